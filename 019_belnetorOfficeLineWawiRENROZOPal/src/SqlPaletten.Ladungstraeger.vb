' Builds parameterized SQL commands for load carriers. Three private routines append the named
' parameters for a pallet row, a document row and an Mde document row. The public functions create
' SELECT or DELETE commands on the company's main connection and return them to the caller to run.
' Every command is scoped by Mandant, taken from man.Id. Purchase documents go to the EK
' pallet-load-carrier table and all others to the VK table. The BelPosStId filter is added as a
' clause and as a parameter under the same test, so the text and the parameters stay in step.
Imports belnetor.OfficeLine.Integration

Imports Renlarex.Core
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.BelegEngine

' The load-carrier commands the pallet code calls that the first commit lacks (parameters only).
Partial Public Class SqlPaletten

    ' The parameters of paletteLadungstraegerSqlInsertCommandTemplate and paletteLadungstraegerSqlUpdateCommandText.
    Private Shared Sub paletteLadungstraegerFillCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal ladungstraeger As Ladungstraeger, ByVal command As IGenericCommand)
        ' Mandant, Versandeinheit, BelegJahr, Typ and Ladungstraeger identify the pallet's carrier
        ' row. The remaining parameters copy the carrier's descriptive, size and weight data from
        ' the Ladungstraeger object into that row.
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Int64), palette.Versandeinheit)
        command.AppendInParameter("BelegJahr", GetType(Int16), palette.Belegjahr)
        ' Typ and Berechnungsart are sent as their Int16 enum numbers, so the stored values change
        ' if the enum members are renumbered.
        command.AppendInParameter("Typ", GetType(Int16), CShort(ladungstraeger.Typ))
        command.AppendInParameter("Ladungstraeger", GetType(String), ladungstraeger.Kennzeichen)
        command.AppendInParameter("Anzahl", GetType(Int32), ladungstraeger.Anzahl)
        command.AppendInParameter("AnzahlFaktor", GetType(Int32), ladungstraeger.AnzahlFaktor)
        command.AppendInParameter("Berechnungsart", GetType(Int16), CShort(ladungstraeger.Berechnungsart))
        command.AppendInParameter("Bezeichnung", GetType(String), ladungstraeger.Bezeichnung)
        command.AppendInParameter("Matchcode", GetType(String), ladungstraeger.Matchcode)
        command.AppendInParameter("Laenge", GetType(Decimal), ladungstraeger.Laenge)
        command.AppendInParameter("Breite", GetType(Decimal), ladungstraeger.Breite)
        command.AppendInParameter("Hoehe", GetType(Decimal), ladungstraeger.Hoehe)
        command.AppendInParameter("WandHoehe", GetType(Decimal), ladungstraeger.WandHoehe)
        command.AppendInParameter("Gewicht", GetType(Decimal), ladungstraeger.Gewicht)
        command.AppendInParameter("Lademeter", GetType(Decimal), ladungstraeger.Lademeter)
        command.AppendInParameter("GewichtsFaktor", GetType(Decimal), ladungstraeger.GewichtsFaktor)
        command.AppendInParameter("Artikelnummer", GetType(String), ladungstraeger.Artikelnummer)
    End Sub

    ' The parameters of BelegLadungstraegerContainerSaveCommand (key, BelegLadungstraegerContainerSqlInsertCommandTemplate and
    ' BelegLadungstraegerContainerSqlUpdateCommandText).
    Private Shared Sub BelegLadungstraegerContainerFillCommand(ByVal man As Mandant, ByVal beleg As Beleg, ByVal lt As Ladungstraeger, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        ' The document is identified by beleg.Handle, sent as BelId. No pallet key is part of
        ' these parameters, so this row belongs to the document and not to a pallet.
        command.AppendInParameter("BelId", GetType(Int32), beleg.Handle)
        command.AppendInParameter("Ladungstraeger", GetType(String), lt.Kennzeichen)
        command.AppendInParameter("Verursacher", GetType(Int16), CShort(lt.Verursacher))
        command.AppendInParameter("Typ", GetType(Int16), CShort(lt.Typ))
        command.AppendInParameter("Anzahl", GetType(Int32), lt.Anzahl)
        command.AppendInParameter("AnzahlFaktor", GetType(Int32), lt.AnzahlFaktor)
        command.AppendInParameter("Berechnungsart", GetType(Int16), CShort(lt.Berechnungsart))
#If TRFS <> 1 Then
        ' These two are appended only when the compile constant TRFS is not 1. In builds where it
        ' is 1, the SQL text used with this routine must not name @BuchungID or @Artikelnummer.
        command.AppendInParameter("BuchungID", GetType(Int32), lt.BuchungID)
        command.AppendInParameter("Artikelnummer", GetType(String), lt.Artikelnummer)
#End If
    End Sub

    ' The parameters of MdeBelegLadungstraegerContainerSaveCommand (key and MdeBelegLadungstraegerContainerSqlInsertCommandTemplate).
    Private Shared Sub MdeBelegLadungstraegerContainerFillCommand(ByVal man As Mandant, ByVal mdeBelId As Int64, ByVal sessionId As Int32, ByVal maschinenNr As String, ByVal lt As Ladungstraeger, ByVal command As IGenericCommand)
        ' This row is keyed by machine, session and MdeBelID instead of a document handle. Unlike
        ' the other two routines, it sends no Typ, AnzahlFaktor or Berechnungsart.
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("MachineID", GetType(String), maschinenNr)
        command.AppendInParameter("SessionID", GetType(Int32), sessionId)
        command.AppendInParameter("MdeBelID", GetType(Int64), mdeBelId)
        command.AppendInParameter("Ladungstraeger", GetType(String), lt.Kennzeichen)
        command.AppendInParameter("Verursacher", GetType(Int16), CShort(lt.Verursacher))
        command.AppendInParameter("Anzahl", GetType(Int32), lt.Anzahl)
    End Sub

    ' The load carrier of the master table by its Kennzeichen and type.
    Public Shared Function LadungstraegerSelect(ByVal man As Mandant, ByVal ladungstraegerKennzeichen As String, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        ' The table name comes from a constant via String.Format, and every value from the caller
        ' goes in as a parameter. This function only builds the command and does not execute it.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(String.Format("SELECT * FROM {0} WHERE Mandant = @Mandant AND Ladungstraeger = @Ladungstraeger AND Typ = @Typ", TABLE_LADUNGSTRAEGER), True)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Ladungstraeger", GetType(String), ladungstraegerKennzeichen)
        cmd.AppendInParameter("Typ", GetType(Int16), CShort(typ))
        Return cmd
    End Function

    ' The load carriers of a pallet (key of PaletteLadungstraegerSaveCommand).
    Public Shared Function LadungstraegerSelect(ByVal man As Mandant, ByVal palette As Palette, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        ' No document filter is used here, so all rows of this pallet and type in the pallet table
        ' are returned.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(String.Format("SELECT * FROM {0} WHERE Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND Typ = @Typ", TABLE_PALETTENLADUNGSTRAEGER), True)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Int64), palette.Versandeinheit)
        cmd.AppendInParameter("BelegJahr", GetType(Int16), palette.Belegjahr)
        cmd.AppendInParameter("Typ", GetType(Int16), CShort(typ))
        Return cmd
    End Function

    ' The load carriers of a pallet on a document (EK table for purchase documents, VK otherwise).
    Public Shared Function LadungstraegerSelect(ByVal man As Mandant, ByVal palette As Palette, ByVal beleg As Beleg, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        ' Only Erfassungsart.Einkauf picks the EK table. Every other value reads the VK table.
        Dim table As String = If(beleg.Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf, TABLE_PALETTENLADUNGSTRAEGER_EK, TABLE_PALETTENLADUNGSTRAEGER_VK)
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(String.Format("SELECT * FROM {0} WHERE Mandant = @Mandant AND BelId = @BelId AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND Typ = @Typ", table), True)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("BelId", GetType(Int32), beleg.Handle)
        cmd.AppendInParameter("Versandeinheit", GetType(Int64), palette.Versandeinheit)
        cmd.AppendInParameter("BelegJahr", GetType(Int16), palette.Belegjahr)
        cmd.AppendInParameter("Typ", GetType(Int16), CShort(typ))
        Return cmd
    End Function

    ' The load carriers of a document position (EK table for purchase documents, VK otherwise; BelPosStId only for parts lists).
    Public Shared Function LadungstraegerSelect(ByVal man As Mandant, ByVal palette As Palette, ByVal belId As Integer, ByVal belPosId As Integer, ByVal belPosStId As Integer, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        ' The kind is passed in rather than read from a Beleg. The caller must hand in the same
        ' kind the rows were written with, or the query looks in the other table.
        Dim table As String = If(erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf, TABLE_PALETTENLADUNGSTRAEGER_EK, TABLE_PALETTENLADUNGSTRAEGER_VK)
        Dim sql As String = String.Format("SELECT * FROM {0} WHERE Mandant = @Mandant AND BelId = @BelId AND BelPosID = @BelPosID AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND Typ = @Typ", table)
        ' For Stueckliste the query is narrowed to one parts-list line. For any other kind,
        ' belPosStId is ignored and rows with any BelPosStId of the position match.
        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Stueckliste Then sql &= " AND BelPosStId = @BelPosStId"
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql, True)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("BelId", GetType(Int32), belId)
        cmd.AppendInParameter("BelPosID", GetType(Int32), belPosId)
        cmd.AppendInParameter("Versandeinheit", GetType(Int64), palette.Versandeinheit)
        cmd.AppendInParameter("BelegJahr", GetType(Int16), palette.Belegjahr)
        cmd.AppendInParameter("Typ", GetType(Int16), CShort(typ))
        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Stueckliste Then cmd.AppendInParameter("BelPosStId", GetType(Int32), belPosStId)
        Return cmd
    End Function

    ' The load carriers of a document position (the table and BelPosStId rule of PaletteLadungstraegerSaveCommand).
    Public Shared Function PalettenLadungstraegerDelete(ByVal man As Mandant, ByVal belPos As BelegPosition, ByVal belPosStId As Integer, ByVal typ As PalettenEnum.Ladungstraegertyp) As IGenericCommand
        ' This checks the raw numbers 4100 and 4000 on belPos.Erfassungsart instead of the enum.
        ' 4100 selects the EK table, and 4000 adds the BelPosStId filter. Every other number
        ' deletes from the VK table without that filter.
        Dim table As String = If(belPos.Erfassungsart = 4100, TABLE_PALETTENLADUNGSTRAEGER_EK, TABLE_PALETTENLADUNGSTRAEGER_VK)
        ' There is no Versandeinheit or BelegJahr condition, so rows of this type are removed for
        ' every pallet booked on the position.
        Dim sql As String = String.Format("DELETE FROM {0} WHERE Mandant = @Mandant AND BelId = @BelId AND BelPosID = @BelPosID AND Typ = @Typ", table)
        If belPos.Erfassungsart = 4000 Then sql &= " AND BelPosStId = @BelPosStId"
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql, True)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("BelId", GetType(Int32), belPos.BelegHandle)
        cmd.AppendInParameter("BelPosID", GetType(Int32), belPos.Handle)
        cmd.AppendInParameter("Typ", GetType(Int16), CShort(typ))
        If belPos.Erfassungsart = 4000 Then cmd.AppendInParameter("BelPosStId", GetType(Int32), belPosStId)
        Return cmd
    End Function

End Class
