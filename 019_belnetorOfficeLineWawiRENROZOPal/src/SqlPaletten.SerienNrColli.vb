' Builds parameterised SQL commands that keep the stored serial numbers, collis and colli charges
' of a pallet position in line with the in-memory PalettePosition. The DeleteNotExisting functions
' remove rows under the position's key whose serial number, ColliId or Charge is no longer in the
' object's collections. The Save functions write one colli or one colli charge as an
' insert-or-update batch. Each overload targets its own table, chosen by the argument type or by
' the document position's Erfassungsart. Every function only builds and returns an
' IGenericCommand, so the caller decides when to run it and in what order.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Engine
Imports System.Text
Partial Public Class SqlPaletten


#Region "Seriennummern"

#Region "Inventursollmenge"
  ''' <summary>
  ''' Builds a DELETE for the inventory serial-number table that removes every row of this pallet
  ''' position, count list and position whose Seriennummer is not among palettePos.Seriennummern.
  ''' The returned command is not executed here.
  ''' </summary>
  Public Shared Function PalettePositionSerienNrDeleteNotExistingCommandInventur(man As Mandant, palettePos As PalettePosition, zaehllisteID As Integer, position As Integer) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    ' The key is Mandant, Versandeinheit, BelegJahr and StID, narrowed by ZaehllisteID and
    ' Position; each placeholder must get a matching AppendInParameter call below.
    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", TABLE_PALETTENPOSSERIENNR_IV)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId AND ZaehllisteID = @ZaehllisteID AND Position = @Position")

    ' Each serial number goes through ToSqlString and is joined with ", ", so two entries S1 and
    ' S2 produce the list text "<S1>, <S2>".
    For Each sn As SeriennummernEintrag In palettePos.Seriennummern
      ' den ID-Key in eine WHERE-Klausel umbasteln
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(sn.Seriennummer.ToSqlString())
    Next
    ' With an empty Seriennummern collection no NOT IN filter is added, so the DELETE removes all
    ' serial-number rows for this key rather than none.
    If sbWhere.Length > 0 Then
      sb.AppendFormat(" AND Seriennummer NOT IN ({0})", sbWhere.ToString())
    End If

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    ' Mandant is bound as Int16 and Versandeinheit as Int64; the other key values are bound as
    ' Integer.
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    ' The count list and position come from the caller's arguments, not from palettePos, so the
    ' caller must pass the values that match the position being synchronised.
    cmd.AppendInParameter("ZaehllisteID", GetType(Integer), zaehllisteID)
    cmd.AppendInParameter("Position", GetType(Integer), position)
    Return cmd
  End Function

#End Region

#Region "Beleg"
  ''' <summary>
  ''' Document-position variant: it deletes serial-number rows under the pallet position plus BelId
  ''' and BelPosID that are no longer in palettePos.Seriennummern. belPosStId is used only when
  ''' Erfassungsart is 4000.
  ''' </summary>
  Public Shared Function PalettePositionSerienNrDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition, belPos As BelegPosition, belPosStId As Integer) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    ' Erfassungsart 4100 selects the _EK table. Every other value, 4000 included, selects the _VK
    ' table.
    If belPos.Erfassungsart = 4100 Then
      tablename = TABLE_PALETTENPOSSERIENNR_EK
    Else
      tablename = TABLE_PALETTENPOSSERIENNR_VK
    End If

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId AND BelId = @BelID AND BelPosID = @BelPosID ")
    ' Only for Erfassungsart 4000 is the filter narrowed by BelPosStId; for any other value rows
    ' are matched without it.
    If belPos.Erfassungsart = 4000 Then
      sb.Append(" AND BelPosStId = @BelPosStId")
    End If

    For Each sn As SeriennummernEintrag In palettePos.Seriennummern
      ' den ID-Key in eine WHERE-Klausel umbasteln
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(sn.Seriennummer.ToSqlString())
    Next
    ' As in the inventory variant, an empty serial-number list leaves out the NOT IN part and
    ' clears every row for this document position.
    If sbWhere.Length > 0 Then
      sb.AppendFormat(" AND Seriennummer NOT IN ({0})", sbWhere.ToString())
    End If

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    ' BelID and BelPosID are taken from the BelegPosition's BelegHandle and Handle.
    cmd.AppendInParameter("BelID", GetType(Integer), belPos.BelegHandle)
    cmd.AppendInParameter("BelPosID", GetType(Integer), belPos.Handle)
    ' This condition must stay identical to the one that appended the @BelPosStId placeholder,
    ' otherwise the placeholder and the parameter list no longer match.
    If belPos.Erfassungsart = 4000 Then
      cmd.AppendInParameter("BelPosStId", GetType(Integer), belPosStId)
    End If

    Return cmd
  End Function
#End Region

#Region "Kommissionierbeleg"
  ''' <summary>
  ''' Commissioning variant: it deletes serial-number rows of the pallet position for one KomBeleg
  ''' that are not in palettePos.Seriennummern.
  ''' </summary>
  Public Shared Function PalettePositionSerienNrDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition, komBeleg As KomBeleg) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    tablename = TABLE_PALETTENPOSSERIENNR_KOM

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    ' BelPosID is part of the filter but is bound to a constant further down, so only rows stored
    ' with BelPosID 0 are matched.
    sb.Append(" AND StID = @StId AND BelId = @BelID AND BelPosID = @BelPosID ")

    For Each sn As SeriennummernEintrag In palettePos.Seriennummern
      ' den ID-Key in eine WHERE-Klausel umbasteln
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(sn.Seriennummer.ToSqlString())
    Next
    If sbWhere.Length > 0 Then
      sb.AppendFormat(" AND Seriennummer NOT IN ({0})", sbWhere.ToString())
    End If

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    cmd.AppendInParameter("BelID", GetType(Integer), komBeleg.BelID)
    ' Always 0 here; the KomBeleg supplies only the document ID.
    cmd.AppendInParameter("BelPosID", GetType(Integer), 0)

    Return cmd
  End Function
#End Region

#Region "Lagerbuchung"
  ''' <summary>
  ''' Stock-booking variant: rows are identified by BuchungsId instead of BelId/BelPosID, and they
  ''' are deleted when their serial number is missing from palettePos.Seriennummern.
  ''' </summary>
  Public Shared Function PalettePositionSerienNrDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition, lagerbuchung As LagerplatzBuchung) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    tablename = TABLE_PALETTENPOSSERIENNR_LAGER

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId AND BuchungsId = @BuchungsId ")

    For Each sn As SeriennummernEintrag In palettePos.Seriennummern
      ' den ID-Key in eine WHERE-Klausel umbasteln
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(sn.Seriennummer.ToSqlString())
    Next
    If sbWhere.Length > 0 Then
      sb.AppendFormat(" AND Seriennummer NOT IN ({0})", sbWhere.ToString())
    End If

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    ' BuchungsId is bound from the LagerplatzBuchung's BuchungsHandle.
    cmd.AppendInParameter("BuchungsId", GetType(Integer), lagerbuchung.BuchungsHandle)

    Return cmd
  End Function
#End Region

#Region "Rueckmeldung"
  ''' <summary>
  ''' Feedback variant: it uses the same table constant as the commissioning overload but filters on
  ''' RueckmeldungID, and it deletes serial numbers absent from palettePos.Seriennummern.
  ''' </summary>
  Public Shared Function PalettePositionSerienNrDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition, rueckmeldung As Rueckmeldung) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    tablename = TABLE_PALETTENPOSSERIENNR_KOM

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId AND RueckmeldungID = @RueckmeldungID ")

    For Each sn As SeriennummernEintrag In palettePos.Seriennummern
      ' den ID-Key in eine WHERE-Klausel umbasteln
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(sn.Seriennummer.ToSqlString())
    Next
    If sbWhere.Length > 0 Then
      sb.AppendFormat(" AND Seriennummer NOT IN ({0})", sbWhere.ToString())
    End If

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    ' RueckmeldungID is bound from the Rueckmeldung's RueckmeldungsHandle.
    cmd.AppendInParameter("RueckmeldungID", GetType(Integer), rueckmeldung.RueckmeldungsHandle)
    Return cmd
  End Function
#End Region

#End Region

#Region "Colli"
  ''' <summary>
  ''' Deletes colli rows of the pallet position, keyed only by Mandant, Versandeinheit, BelegJahr
  ''' and StID, whose ColliId is not in palettePos.Collis.
  ''' </summary>
  Public Shared Function PalettePositionCollisDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    tablename = TABLE_PALETTENPOSCOLLIS

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId ")

    ' ColliId is appended through StringBuilder.Append without ToSqlString, so collis 3 and 7 give
    ' "3, 7" and the filter " AND ColliId NOT IN (3, 7)".
    For Each posColli As Colli In palettePos.Collis
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(posColli.ColliId)
    Next
    ' No collis means no NOT IN filter, so every colli row of the position is deleted.
    If sbWhere.Length > 0 Then
      sb.AppendFormat(" AND ColliId NOT IN ({0})", sbWhere.ToString())
    End If

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    Return cmd
  End Function

  ''' <summary>
  ''' Document-position variant of the colli cleanup, with the same table rule (4100 gives _EK,
  ''' otherwise _VK) and the extra BelPosStId filter only for Erfassungsart 4000.
  ''' </summary>
  Public Shared Function PalettePositionCollisDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition, belPos As BelegPosition, belPosStId As Integer) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    If belPos.Erfassungsart = 4100 Then
      tablename = TABLE_PALETTENPOSCOLLIS_EK
    Else
      tablename = TABLE_PALETTENPOSCOLLIS_VK
    End If

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId AND BelId = @BelID AND BelPosID = @BelPosID ")
    If belPos.Erfassungsart = 4000 Then
      sb.Append(" AND BelPosStId = @BelPosStId")
    End If

    ' The list is built from the same Collis collection as the position-only variant, so both
    ' tables are trimmed to the same set of ColliIds.
    For Each posColli As Colli In palettePos.Collis
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(posColli.ColliId)
    Next
    If sbWhere.Length > 0 Then
      sb.AppendFormat(" AND ColliId NOT IN ({0})", sbWhere.ToString())
    End If

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    cmd.AppendInParameter("BelID", GetType(Integer), belPos.BelegHandle)
    cmd.AppendInParameter("BelPosID", GetType(Integer), belPos.Handle)
    ' Must mirror the condition that added the BelPosStId placeholder above.
    If belPos.Erfassungsart = 4000 Then
      cmd.AppendInParameter("BelPosStId", GetType(Integer), belPosStId)
    End If

    Return cmd
  End Function
#End Region

#Region "Colli-Chargen"
  ''' <summary>
  ''' Removes colli-charge rows of the pallet position whose ColliId is not in palettePos.Collis.
  ''' This clears the charges of collis that were removed, and the charges of collis that remain are
  ''' handled by PalettePositionColliChargenDeleteNotExistingCommand.
  ''' </summary>
  Public Shared Function PalettePositionCollisChargenDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    tablename = TABLE_PALETTENPOSCOLLISCHARGEN

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId ")

    For Each posColli As Colli In palettePos.Collis
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(posColli.ColliId)
    Next
    ' An empty Collis collection drops the filter and deletes all colli-charge rows of the
    ' position.
    If sbWhere.Length > 0 Then
      sb.AppendFormat(" AND ColliId NOT IN ({0})", sbWhere.ToString())
    End If

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    Return cmd
  End Function

  ''' <summary>
  ''' Document-position variant of the colli-charge cleanup. Unlike the serial-number and colli
  ''' variants it never filters on BelPosStId, whatever the Erfassungsart.
  ''' </summary>
  Public Shared Function PalettePositionCollisChargenDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition, belPos As BelegPosition) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    If belPos.Erfassungsart = 4100 Then
      tablename = TABLE_PALETTENPOSCOLLISCHARGEN_EK
    Else
      tablename = TABLE_PALETTENPOSCOLLISCHARGEN_VK
    End If

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId AND BelId = @BelID AND BelPosID = @BelPosID ")

    For Each posColli As Colli In palettePos.Collis
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(posColli.ColliId)
    Next
    If sbWhere.Length > 0 Then
      sb.AppendFormat(" AND ColliId NOT IN ({0})", sbWhere.ToString())
    End If

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    cmd.AppendInParameter("BelID", GetType(Int32), belPos.BelegHandle)
    cmd.AppendInParameter("BelPosID", GetType(Int32), belPos.Handle)

    Return cmd
  End Function

  ''' <summary>
  ''' Per-colli cleanup: for one colli it deletes every charge row whose Charge value is no longer
  ''' in colli.Chargen.
  ''' </summary>
  Public Shared Function PalettePositionColliChargenDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition, colli As Colli) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    tablename = TABLE_PALETTENPOSCOLLISCHARGEN

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId ")
    sb.Append(" AND ColliID = @ColliID ")

    ' Each Charge.Charge string goes through ToSqlString and the values are joined with ", ", as
    ' with the serial numbers.
    For Each colliCharge As Charge In colli.Chargen
      ' den ID-Key in eine WHERE-Klausel umbasteln
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(colliCharge.Charge.ToSqlString())
    Next
    ' The check here uses colli.Chargen.Count instead of the builder length. An empty Chargen
    ' collection omits the filter, and the DELETE then removes all charges of that colli.
    If colli.Chargen.Count > 0 Then
      sb.AppendFormat(" AND Charge NOT IN ({0})", sbWhere.ToString())
    End If


    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    ' ColliID comes from the colli argument; palettePos supplies only the position key.
    cmd.AppendInParameter("ColliID", GetType(Integer), colli.ColliId)

    Return cmd
  End Function

  ''' <summary>
  ''' Document-position form of the per-colli charge cleanup, picking the _EK or _VK charge table
  ''' from Erfassungsart with no BelPosStId filter.
  ''' </summary>
  Public Shared Function PalettePositionColliChargenDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition, colli As Colli, belPos As BelegPosition) As IGenericCommand
    Dim sb As New StringBuilder()
    Dim sbWhere As New StringBuilder()

    Dim tablename As String
    If belPos.Erfassungsart = 4100 Then
      tablename = TABLE_PALETTENPOSCOLLISCHARGEN_EK
    Else
      tablename = TABLE_PALETTENPOSCOLLISCHARGEN_VK
    End If

    sb.AppendFormat("DELETE FROM {0} WHERE Mandant = @Mandant AND", tablename)
    sb.Append(" Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
    sb.Append(" AND StID = @StId AND BelId = @BelID AND BelPosID = @BelPosID ")
    sb.Append(" AND ColliID = @ColliID ")

    For Each colliCharge As Charge In colli.Chargen
      ' den ID-Key in eine WHERE-Klausel umbasteln
      If sbWhere.Length > 0 Then
        sbWhere.Append(", ")
      End If
      sbWhere.Append(colliCharge.Charge.ToSqlString())
    Next
    If colli.Chargen.Count > 0 Then
      sb.AppendFormat(" AND Charge NOT IN ({0})", sbWhere.ToString())
    End If


    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
    cmd.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
    cmd.AppendInParameter("StId", GetType(Integer), palettePos.StID)

    cmd.AppendInParameter("BelID", GetType(Int32), belPos.BelegHandle)
    cmd.AppendInParameter("BelPosID", GetType(Int32), belPos.Handle)

    cmd.AppendInParameter("ColliID", GetType(Int32), colli.ColliId)

    Return cmd
  End Function
#End Region

#Region "Methoden zum Speichern der Collis etc."
  ''' <summary>
  ''' Builds one SQL batch that inserts the colli row when no row with its key exists and otherwise
  ''' updates it. The caller therefore does not need to know whether the colli was saved before.
  ''' </summary>
  Public Shared Function PalettePositionColliSaveCommand(man As Mandant, palPos As PalettePosition, colli As Colli) As IGenericCommand

    ' Cmd-String zusammensetzen
    Dim sb As New StringBuilder
    ' The same key text is used for the existence check and for the UPDATE's WHERE, so both parts
    ' always address the same row.
    Dim whereSql As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND ColliID = @ColliID"
    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSCOLLIS, whereSql)
    sb.Append(" BEGIN ")
    sb.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSCOLLIS)
    ' Column and value lists come from helper functions, which must list their entries in the same
    ' order for the INSERT to map values to the right columns.
    sb.Append(palettePositionColliSqlInsertCommandFields())
    sb.Append(") VALUES (")
    sb.Append(palettePositionColliSqlInsertCommandValues())
    sb.Append(")")
    sb.Append(" END ")
    sb.Append(" ELSE ")
    sb.Append(" BEGIN ")
    sb.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOSCOLLIS)
    ' The SET list is passed to AppendFormat as the format string itself, so any text it returns
    ' is run through format parsing.
    sb.AppendFormat(palettePositionColliSqlUpdateCommandText())
    sb.AppendFormat(" WHERE {0}", whereSql)
    sb.Append(" END ")

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    ' The SQL text is complete before palettePositionColliFillCommand receives the command, and
    ' that helper is expected to bind every placeholder the helper texts use, including @ColliID.
    palettePositionColliFillCommand(man, palPos, colli, cmd)
    Return cmd
  End Function

  ''' <summary>
  ''' Document-position upsert for a colli: it uses the _EK or _VK table, and it extends both the
  ''' key and the inserted columns with BelId, BelPosID and, for Erfassungsart 4000 only,
  ''' BelPosStID.
  ''' </summary>
  Public Shared Function PalettePositionColliSaveCommand(man As Mandant, palPos As PalettePosition, colli As Colli, belPos As BelegPosition, belPosStId As Integer) As IGenericCommand
    ' Cmd-String zusammensetzen
    Dim sb As New StringBuilder
    Dim whereSql As String
    Dim cmd As IGenericCommand

    Dim tablename As String
    If belPos.Erfassungsart = 4100 Then
      tablename = TABLE_PALETTENPOSCOLLIS_EK
    Else
      tablename = TABLE_PALETTENPOSCOLLIS_VK
    End If

    ' For Erfassungsart 4000 the key gains BelPosStId, so rows that differ only in that value are
    ' kept apart. Other values ignore it.
    whereSql = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND ColliID = @ColliID AND BelId = @BelID AND BelPosID = @BelPosID"
    If belPos.Erfassungsart = 4000 Then
      whereSql &= " AND BelPosStId = @BelPosStId"
    End If

    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", tablename, whereSql)
    sb.Append(" BEGIN ")
    sb.AppendFormat(" INSERT INTO {0} ( ", tablename)
    sb.Append(palettePositionColliSqlInsertCommandFields())
    ' These extra column names are appended after the shared field list, and the matching
    ' placeholders are appended after the shared value list in the same order.
    sb.Append(", BelId")
    sb.Append(", BelPosID")
    If belPos.Erfassungsart = 4000 Then
      sb.Append(", BelPosStID")
    End If
    sb.Append(") VALUES (")
    sb.Append(palettePositionColliSqlInsertCommandValues())
    sb.Append(", @BelId")
    sb.Append(", @BelPosID")
    ' Uses the same Erfassungsart test as the column list, so the column and value counts stay
    ' equal.
    If belPos.Erfassungsart = 4000 Then
      sb.Append(", @BelPosStID")
    End If
    sb.Append(")")
    sb.Append(" END ")
    sb.Append(" ELSE ")
    sb.Append(" BEGIN ")
    sb.AppendFormat(" UPDATE {0} SET  ", tablename)
    sb.AppendFormat(palettePositionColliSqlUpdateCommandText())
    sb.AppendFormat(" WHERE {0}", whereSql)
    sb.Append(" END ")

    cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    ' The shared fill routine runs first, and the document-specific parameters are appended after
    ' it, each under the same condition as its placeholder.
    palettePositionColliFillCommand(man, palPos, colli, cmd)
    cmd.AppendInParameter("BelID", GetType(Integer), belPos.BelegHandle)
    cmd.AppendInParameter("BelPosID", GetType(Integer), belPos.Handle)
    If belPos.Erfassungsart = 4000 Then
      cmd.AppendInParameter("BelPosStID", GetType(Int32), belPosStId)
    End If
    Return (cmd)
  End Function

  ''' <summary>
  ''' Insert-or-update for a single charge of a colli. Its key extends the colli key with Charge, so
  ''' each distinct charge value of a colli is its own row.
  ''' </summary>
  Public Shared Function PalettePositionColliChargeSaveCommand(man As Mandant, palPos As PalettePosition, colli As Colli, charge As Charge) As IGenericCommand
    ' Cmd-String zusammensetzen
    Dim sb As New StringBuilder
    ' The key includes @Charge, so palettePositionColliChargeFillCommand has to bind Charge as
    ' well as the colli key values.
    Dim whereSql As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND ColliID = @ColliID AND Charge = @Charge"
    sb.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSCOLLISCHARGEN, whereSql)
    sb.Append(" BEGIN ")
    sb.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSCOLLISCHARGEN)
    sb.Append(palettePositionColliChargeSqlInsertCommandFields())
    sb.Append(") VALUES (")
    sb.Append(palettePositionColliChargeSqlInsertCommandValues())
    sb.Append(")")
    sb.Append(" END ")
    sb.Append(" ELSE ")
    sb.Append(" BEGIN ")
    sb.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOSCOLLISCHARGEN)
    sb.AppendFormat(palettePositionColliChargeSqlUpdateCommandText())
    sb.AppendFormat(" WHERE {0}", whereSql)
    sb.Append(" END ")

    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
    ' The parameters are bound only after the text is built, by the charge-specific fill helper,
    ' which receives the position, the colli and the charge.
    palettePositionColliChargeFillCommand(man, palPos, colli, charge, cmd)
    Return cmd
  End Function
#End Region

End Class
