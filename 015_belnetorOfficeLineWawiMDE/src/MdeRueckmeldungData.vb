' Reads and writes rows of the abaMdeRueckmeldungen table as MdeRueckmeldungItem objects for one
' Mandant. GetOpenedItem finds the record for a document position and recorder that has a start
' time but no end time, so that a later end stamp can complete it. SaveItem is the entry point for
' writing. It gives the item an ID from the Mandant's TAN source if it has none, then chooses
' insert or update by whether RowGuid is still empty. InsertItem and UpdateItem build
' parameterised statements whose values all come from fillCommand, so both paths bind the same
' parameter set.
Imports System.Text

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine


Public Class MdeRueckmeldungData
    ''' <summary>
    ''' The filter is built as literal SQL. The Mandant id and both integer IDs are formatted in
    ''' directly, and the recorder name goes through SqlStrings.ToSqlString. A record counts as open
    ''' when DatumZeitStart is set and DatumZeitEnde is null. Returns Nothing when no row matches.
    ''' </summary>
    Public Shared Function GetOpenedItem(man As Mandant, faBelId As Integer, faBelPosId As Integer, erfasse As String) As MdeRueckmeldungItem
        Dim sb As New StringBuilder
        sb.Append("select * from abaMdeRueckmeldungen ")
        sb.AppendFormat(" WHERE Mandant = {0}", man.Id)
        sb.AppendFormat(" and ReferenzBelID = {0}", faBelId)
        sb.AppendFormat(" and ReferenzBelPosID = {0}", faBelPosId)
        sb.AppendFormat(" and MdeErfasserStart = {0}", Renlarex.Core.Tools.SqlStrings.ToSqlString(erfasse))
        sb.Append(" and not DatumZeitStart is null")
        sb.Append(" and DatumZeitEnde is null")
        Using rde As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sb.ToString)

            ' Only the first row read is used. If several open rows match, the rest are ignored,
            ' and the query sets no order to decide which one comes first.
            If rde.Read Then
                Dim l = New MdeRueckmeldungItem
                l.Mandant = ConversionHelper.ToInt16(rde("Mandant"))
                l.MachineID = ConversionHelper.ToString(rde("MachineID"))
                l.MdeRueckMeldungID = ConversionHelper.ToInt32(rde("MdeRueckMeldungID"))
                l.ReferenzBelID = ConversionHelper.ToInt32(rde("ReferenzBelID"))
                l.ReferenzBelPosID = ConversionHelper.ToInt32(rde("ReferenzBelPosID"))
                l.MdeErfasserStart = ConversionHelper.ToString(rde("MdeErfasserStart"))
                l.MdeErfasserEnde = ConversionHelper.ToString(rde("MdeErfasserEnde"))
                l.Typ = ConversionHelper.ToInt16(rde("Typ"))
                l.Arbeitsplatznummer = ConversionHelper.ToString(rde("Arbeitsplatznummer"))
                l.Mitarbeiternummer = ConversionHelper.ToString(rde("Mitarbeiternummer"))
                l.IstRuesten = ConversionHelper.ToBoolean(rde("IstRuesten"))
                l.DatumZeitStart = ConversionHelper.ToDateTime(rde("DatumZeitStart"))
                l.DatumZeitEnde = ConversionHelper.ToDateTime(rde("DatumZeitEnde"))
                l.PauseStart = ConversionHelper.ToDateTime(rde("PauseStart"))
                l.PauseEnde = ConversionHelper.ToDateTime(rde("PauseEnde"))
                l.Menge = ConversionHelper.ToDecimal(rde("Menge"))
                l.MengeGut = ConversionHelper.ToDecimal(rde("MengeGut"))
                l.IstEnde = ConversionHelper.ToBoolean(rde("IstEnde"))
                l.Stillstandnummer = ConversionHelper.ToString(rde("Stillstandnummer"))
                l.FARueckMeldungID = ConversionHelper.ToInt32(rde("FARueckMeldungID"))
                l.Status = ConversionHelper.ToInt16(rde("Status"))
                l.StatusBearbeiter = ConversionHelper.ToString(rde("StatusBearbeiter"))
                l.StatusDatum = ConversionHelper.ToDateTime(rde("StatusDatum"))
                l.MdeFehler = ConversionHelper.ToString(rde("MdeFehler"))
                l.MdeWarnungen = ConversionHelper.ToString(rde("MdeWarnungen"))
                ' RowGuid is read as text and parsed, matching fillCommand, which writes it as a
                ' string. A filled RowGuid is what later makes SaveItem update this item rather
                ' than insert it.
                l.RowGuid = New Guid(ConversionHelper.ToString(rde("RowGuid")))
                l.Leistungsgrad = ConversionHelper.ToDecimal(rde("Leistungsgrad"))
                Return l
            End If
        End Using

        Return Nothing
    End Function


    ''' <summary>
    ''' Insert versus update is decided by RowGuid alone, not by the ID. Example: a new item with
    ''' MdeRueckMeldungID 0 and an empty RowGuid first gets an ID from GetTan, then a new Guid, and
    ''' is inserted. An item loaded by GetOpenedItem keeps its ID and RowGuid and is updated.
    ''' </summary>
    Public Shared Sub SaveItem(man As Mandant, item As MdeRueckmeldungItem)
        If item.MdeRueckMeldungID <= 0 Then
            ' Any ID of zero or below is replaced by the number GetTan returns for this table and
            ' Mandant. The ID is written back into the item, so the caller sees it after saving.
            item.MdeRueckMeldungID = man.MainDevice.GetTan("abaMdeRueckmeldungen", man.Id)
        End If

        ' The Guid must be set before InsertItem runs, because fillCommand binds it as the
        ' @RowGuid value of the new row.
        If item.RowGuid = Guid.Empty Then
            item.RowGuid = Guid.NewGuid
            InsertItem(man, item)
        Else
            UpdateItem(man, item)
        End If
    End Sub

    ''' <summary>
    ''' Every column is listed with a matching @ placeholder in the same order. A column added here
    ''' needs a parameter of the same name in fillCommand, otherwise the statement has an unbound
    ''' placeholder.
    ''' </summary>
    Public Shared Sub InsertItem(man As Mandant, item As MdeRueckmeldungItem)
        Dim sb As New StringBuilder
        sb.Append("Insert into abaMdeRueckmeldungen ")
        sb.Append(" (")
        sb.Append(" Mandant")
        sb.Append(", MachineID")
        sb.Append(", MdeRueckMeldungID")
        sb.Append(", ReferenzBelID")
        sb.Append(", ReferenzBelPosID")
        sb.Append(", MdeErfasserStart")
        sb.Append(", MdeErfasserEnde")
        sb.Append(", Typ")
        sb.Append(", Arbeitsplatznummer")
        sb.Append(", Mitarbeiternummer")
        sb.Append(", IstRuesten")
        sb.Append(", DatumZeitStart")
        sb.Append(", DatumZeitEnde")
        sb.Append(", PauseStart")
        sb.Append(", PauseEnde")
        sb.Append(", Menge")
        sb.Append(", MengeGut")
        sb.Append(", IstEnde")
        sb.Append(", Stillstandnummer")
        sb.Append(", FARueckMeldungID")
        sb.Append(", Status")
        sb.Append(", StatusBearbeiter")
        sb.Append(", StatusDatum")
        sb.Append(", MdeFehler")
        sb.Append(", MdeWarnungen")
        sb.Append(", RowGuid")
        sb.Append(", Leistungsgrad ")
        sb.Append(" ) ")
        sb.Append(" values ")
        sb.Append(" (")
        sb.Append(" @Mandant")
        sb.Append(", @MachineID")
        sb.Append(", @MdeRueckMeldungID")
        sb.Append(", @ReferenzBelID")
        sb.Append(", @ReferenzBelPosID")
        sb.Append(", @MdeErfasserStart")
        sb.Append(", @MdeErfasserEnde")
        sb.Append(", @Typ")
        sb.Append(", @Arbeitsplatznummer")
        sb.Append(", @Mitarbeiternummer")
        sb.Append(", @IstRuesten")
        sb.Append(", @DatumZeitStart")
        sb.Append(", @DatumZeitEnde")
        sb.Append(", @PauseStart")
        sb.Append(", @PauseEnde")
        sb.Append(", @Menge")
        sb.Append(", @MengeGut")
        sb.Append(", @IstEnde")
        sb.Append(", @Stillstandnummer")
        sb.Append(", @FARueckMeldungID")
        sb.Append(", @Status")
        sb.Append(", @StatusBearbeiter")
        sb.Append(", @StatusDatum")
        sb.Append(", @MdeFehler")
        sb.Append(", @MdeWarnungen")
        sb.Append(", @RowGuid")
        sb.Append(", @Leistungsgrad ")
        sb.Append(" ) ")

        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        fillCommand(man, item, cmd)
        cmd.ExecuteNonQuery()
    End Sub


    ''' <summary>
    ''' The row is located by RowGuid only. Mandant, MachineID, MdeRueckMeldungID and the two
    ''' reference IDs are not in the SET list, so their stored values stay as inserted even though
    ''' fillCommand still binds them. RowGuid is set to the same value it is matched on.
    ''' </summary>
    Public Shared Sub UpdateItem(man As Mandant, item As MdeRueckmeldungItem)
        Dim sb As New StringBuilder
        sb.Append("UPDATE abaMdeRueckmeldungen ")
        sb.Append(" set ")
        sb.Append(" MdeErfasserStart = @MdeErfasserStart")
        sb.Append(", MdeErfasserEnde = @MdeErfasserEnde")
        sb.Append(", Typ = @Typ")
        sb.Append(", Arbeitsplatznummer = @Arbeitsplatznummer")
        sb.Append(", Mitarbeiternummer = @Mitarbeiternummer")
        sb.Append(", IstRuesten = @IstRuesten")
        sb.Append(", DatumZeitStart = @DatumZeitStart")
        sb.Append(", DatumZeitEnde = @DatumZeitEnde")
        sb.Append(", PauseStart = @PauseStart")
        sb.Append(", PauseEnde = @PauseEnde")
        sb.Append(", Menge = @Menge")
        sb.Append(", MengeGut = @MengeGut")
        sb.Append(", IstEnde = @IstEnde")
        sb.Append(", Stillstandnummer = @Stillstandnummer")
        sb.Append(", FARueckMeldungID = @FARueckMeldungID")
        sb.Append(", Status = @Status")
        sb.Append(", StatusBearbeiter = @StatusBearbeiter")
        sb.Append(", StatusDatum = @StatusDatum")
        sb.Append(", MdeFehler = @MdeFehler")
        sb.Append(", MdeWarnungen = @MdeWarnungen")
        sb.Append(", RowGuid = @RowGuid")
        sb.Append(", Leistungsgrad  = @Leistungsgrad")
        sb.Append(" where ")
        sb.Append(" RowGuid = @RowGuid")

        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        fillCommand(man, item, cmd)
        cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Binds one parameter per column for both InsertItem and UpdateItem. Mandant is taken from
    ''' man.Id, not from item.Mandant. Booleans are stored as Int16, with -1 for true and 0 for
    ''' false.
    ''' </summary>
    Private Shared Sub fillCommand(man As Mandant, item As MdeRueckmeldungItem, cmd As IGenericCommand)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("MachineID", GetType(String), item.MachineID)
        cmd.AppendInParameter("MdeRueckMeldungID", GetType(Int32), item.MdeRueckMeldungID)
        cmd.AppendInParameter("ReferenzBelID", GetType(Int32), item.ReferenzBelID)
        cmd.AppendInParameter("ReferenzBelPosID", GetType(Int32), item.ReferenzBelPosID)
        cmd.AppendInParameter("MdeErfasserStart", GetType(String), item.MdeErfasserStart)
        cmd.AppendInParameter("MdeErfasserEnde", GetType(String), item.MdeErfasserEnde)
        cmd.AppendInParameter("Typ", GetType(Int16), item.Typ)
        cmd.AppendInParameter("Arbeitsplatznummer", GetType(String), item.Arbeitsplatznummer)
        cmd.AppendInParameter("Mitarbeiternummer", GetType(String), item.Mitarbeiternummer)
        ' IIf evaluates both branches and returns Object, so the parameter value is the boxed -1
        ' or 0.
        cmd.AppendInParameter("IstRuesten", GetType(Int16), IIf(item.IstRuesten, -1, 0))
        ' A date that DateTimeHelper.IsValidDate rejects is stored as NULL. This is how an
        ' unfinished record keeps DatumZeitEnde null, which GetOpenedItem relies on to find it
        ' again.
        cmd.AppendInParameter("DatumZeitStart", GetType(Date), IIf(DateTimeHelper.IsValidDate(item.DatumZeitStart), item.DatumZeitStart, DBNull.Value))
        cmd.AppendInParameter("DatumZeitEnde", GetType(Date), IIf(DateTimeHelper.IsValidDate(item.DatumZeitEnde), item.DatumZeitEnde, DBNull.Value))
        cmd.AppendInParameter("PauseStart", GetType(Date), IIf(DateTimeHelper.IsValidDate(item.PauseStart), item.PauseStart, DBNull.Value))
        cmd.AppendInParameter("PauseEnde", GetType(Date), IIf(DateTimeHelper.IsValidDate(item.PauseEnde), item.PauseEnde, DBNull.Value))
        cmd.AppendInParameter("Menge", GetType(Decimal), item.Menge)
        cmd.AppendInParameter("MengeGut", GetType(Decimal), item.MengeGut)
        ' CShort(True) is -1 in Visual Basic, so IstEnde is stored the same way as IstRuesten.
        cmd.AppendInParameter("IstEnde", GetType(Int16), CShort(item.IstEnde))
        cmd.AppendInParameter("Stillstandnummer", GetType(String), item.Stillstandnummer)
        cmd.AppendInParameter("FARueckMeldungID", GetType(Int32), item.FARueckMeldungID)
        cmd.AppendInParameter("Status", GetType(Int16), item.Status)
        cmd.AppendInParameter("StatusBearbeiter", GetType(String), item.StatusBearbeiter)
        cmd.AppendInParameter("StatusDatum", GetType(Date), IIf(DateTimeHelper.IsValidDate(item.StatusDatum), item.StatusDatum, DBNull.Value))
        cmd.AppendInParameter("MdeFehler", GetType(String), item.MdeFehler)
        cmd.AppendInParameter("MdeWarnungen", GetType(String), item.MdeWarnungen)
        ' The Guid is bound in its string form, the same form that GetOpenedItem parses back.
        cmd.AppendInParameter("RowGuid", GetType(String), item.RowGuid.ToString())
        cmd.AppendInParameter("Leistungsgrad", GetType(Decimal), item.Leistungsgrad)

    End Sub


End Class
