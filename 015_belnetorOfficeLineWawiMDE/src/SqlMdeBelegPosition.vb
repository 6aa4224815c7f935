' Builds the SQL text and parameterized commands that store and read scanner document positions
' (MdeBelegPosition) in one of three tables chosen by the save mode. SaveCommand combines the key
' clause from getClauseMdePos with the insert and update column templates into a single IF NOT
' EXISTS ... INSERT ... ELSE UPDATE batch, binds the values through mdePosFillCommand, and returns
' the command for the caller to run. The column templates and the parameter fill must name the
' same columns, including one entry per user-defined field, so every @name written into a template
' needs a matching parameter. In archive mode the change number AenderungsNr joins the key, the
' column lists and the parameters. MdeBelegPositionenSelect returns plain SQL text for all
' positions of one document, and UpdateSollBelegPositionFarbeCommand rewrites only the colour
' columns of one position.
Imports System.Data.SqlClient
Imports System.Text
Imports Renlarex.OfficeLine.Business
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports abaMde = belnetor.Mde
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data.DataTools
Imports Renlarex.OfficeLine.Data.DataBaseTypes
Imports Renlarex.OfficeLine.Wawi.Utilities.DataTypeTools

''' <summary>
''' Has only Shared members and no fields, so it keeps no state between calls and each call builds
''' fresh SQL from its arguments.
''' </summary>
Public Class SqlMdeBelegPosition
#Region "Private Methoden"

    ''' <summary>
    ''' The returned name is spliced straight into the SQL text, so only these three literals ever
    ''' reach the statements; any mode other than STANDARD or ARCHIVE selects the history table.
    ''' </summary>
    Friend Shared Function getTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD Then
            Return "abaMdeBelegePositionen"
        ElseIf saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Return "abaMdeArchivBelPos"
        Else
            Return "abaMdeHistorieBelPos"
        End If
    End Function


    ''' <summary>
    ''' Returns the key condition without a leading WHERE, so callers prepend it themselves. For
    ''' Mandant 1, SessionID 7, MdeBelID 1001 and MdeBelPosID 3 it yields " (Mandant=1) AND
    ''' (MachineID=&lt;quoted id&gt;) AND (SessionID=7) AND (MdeBelID=1001) AND (MdeBelPosID=3)". It
    ''' returns the StringBuilder itself, so a caller can append further conditions.
    ''' </summary>
    Public Shared Function getClauseMdePos(ByVal man As Mandant, ByVal mdePos As MdeBelegPosition, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
        Dim clause As New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        ' MachineID is the only text key and passes through SqlStrings.ToSqlString; the numeric
        ' keys are inserted as their plain string form.
        clause.AppendFormat(" AND (MachineID={0})", SqlStrings.ToSqlString(mdePos.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePos.SessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePos.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePos.MdeBelPosId)
        ' The archive can hold several rows for one position, one per change number, so
        ' AenderungsNr narrows the match to exactly one of them.
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePos.AenderungsNummer)
        End If
        Return clause
    End Function

    ''' <summary>
    ''' Produces the same clause as getClauseMdePos for the same arguments.
    ''' </summary>
    Public Shared Function getClauseMdePosReferenzen(ByVal man As Mandant, _
                                                     ByVal mdePos As MdeBelegPosition, _
                                                     ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
        Dim clause As New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", SqlStrings.ToSqlString(mdePos.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePos.SessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePos.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePos.MdeBelPosId)
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePos.AenderungsNummer)
        End If
        Return clause
    End Function

    ''' <summary>
    ''' Leaves out MdeBelPosID, so the clause matches every position of one document rather than a
    ''' single position.
    ''' </summary>
    Private Shared Function getClauseMdeBeleg(ByVal man As Mandant, _
                                              ByVal mdeBeleg As MdeBeleg, _
                                              ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
        Dim clause As New StringBuilder()
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", SqlStrings.ToSqlString(mdeBeleg.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdeBeleg.SessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdeBeleg.MdeBelID)
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdeBeleg.AenderungsNummer)
        End If
        Return clause
    End Function

    Private Shared Function mdePosUpdateTemplate(ByVal mdePos As MdeBelegPosition, _
                                                 ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        'Update
        Dim updateTemplate As New StringBuilder()
        updateTemplate.Append(" Mandant = @Mandant")
        updateTemplate.Append(", MachineID = @MachineID")
        updateTemplate.Append(", SessionID = @SessionID")
        updateTemplate.Append(", MdeBelID = @MdeBelID")
        updateTemplate.Append(", MdeBelPosID = @MdeBelPosID")
        updateTemplate.Append(", MdeBelPosStId = @MdeBelPosStId")
        updateTemplate.Append(", PosIndex = @PosIndex")
        updateTemplate.Append(", Artikelnummer = @Artikelnummer")
        updateTemplate.Append(", EANNummer = @EANNummer")
        updateTemplate.Append(", AuspraegungID = @AuspraegungID")
        updateTemplate.Append(", Bezeichnung1 = @Bezeichnung1")
        updateTemplate.Append(", Bezeichnung2 = @Bezeichnung2")
        updateTemplate.Append(", Liefertermin = @Liefertermin")
        updateTemplate.Append(", MdeErfassungBeginn = @MdeErfassungBeginn")
        updateTemplate.Append(", MdeErfassungEnde = @MdeErfassungEnde")
        updateTemplate.Append(", MdeErfassungDauer = @MdeErfassungDauer")
        updateTemplate.Append(", MdeErfassungPauseBeginn = @MdeErfassungPauseBeginn")
        updateTemplate.Append(", MdeErfassungPauseEnde = @MdeErfassungPauseEnde")
        updateTemplate.Append(", MdeErfassungPauseDauer = @MdeErfassungPauseDauer")
        updateTemplate.Append(", Menge = @Menge")
        updateTemplate.Append(", Mengeneinheit = @Mengeneinheit")
        updateTemplate.Append(", MengeArt = @MengeArt")
        updateTemplate.Append(", LagerplatzID = @LagerplatzID")
        updateTemplate.Append(", Einzelpreis = @Einzelpreis")
        updateTemplate.Append(", Rabatt = @Rabatt")
        updateTemplate.Append(", Rabattbetrag = @Rabattbetrag")
        updateTemplate.Append(", Nachweispflicht = @Nachweispflicht")
        updateTemplate.Append(", Chargenpflicht = @Chargenpflicht")
        updateTemplate.Append(", Status = @Status")
        updateTemplate.Append(", Gesamtpreis = @Gesamtpreis")
        updateTemplate.Append(", HerkunftsLPKennung = @HerkunftsLPKennung")
        updateTemplate.Append(", MengeBasis = @MengeBasis")
        updateTemplate.Append(", MengeBasisMin = @MengeBasisMin")
        updateTemplate.Append(", MengeBasisMax = @MengeBasisMax")
        updateTemplate.Append(", MengeVerarbeitet = @MengeVerarbeitet")
        updateTemplate.Append(", SollbelegBelPosId = @SollbelegBelPosId")
        updateTemplate.Append(", PosType = @PosType")
        updateTemplate.Append(", Ladungstraeger = @Ladungstraeger")
        updateTemplate.Append(", FarbeID = @FarbeID")
        updateTemplate.Append(", FarbeIDHex = @FarbeIDHex")
        updateTemplate.Append(", IstEinzelpreisManuell = @IstEinzelpreisManuell")
        updateTemplate.Append(", StuecklistenTyp = @StuecklistenTyp")
        updateTemplate.Append(", MengeFaktor = @MengeFaktor")
        updateTemplate.Append(", IstErsatzartikel = @IstErsatzartikel")
        updateTemplate.Append(", MengeUmrechnung = @MengeUmrechnung")
        updateTemplate.Append(", MengeNKS = @MengeNKS")
        updateTemplate.Append(", MengeBasiseinheit = @MengeBasiseinheit")
        updateTemplate.Append(", MengeBasisNKS = @MengeBasisNKS")
        'MdeBelegpostion
        updateTemplate.Append(", Memo = @Memo")
        updateTemplate.Append(", MdeWarnungen = @MdeWarnungen")
        updateTemplate.Append(", MdeFehler = @MdeFehler")
        ' Only archive mode writes the change number, matching the AenderungsNr parameter that
        ' mdePosFillCommand binds in that mode only.
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            updateTemplate.Append(", AenderungsNr = @AenderungsNr")
        End If
        ' Each user-defined field uses its own name as both the column name and the parameter
        ' name, in the order of UserProperties.
        For Each userProp As UserDefinedField In mdePos.UserProperties
            updateTemplate.AppendFormat(", {0} = @{0}", userProp.Name)
        Next
        Return updateTemplate.ToString
    End Function

    Private Shared Function mdePosInsertTemplate(ByVal mdePos As MdeBelegPosition, _
                                                 ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim insertTemplate As New StringBuilder()
        insertTemplate.Append(" {0}Mandant")
        insertTemplate.Append(", {0}MachineID")
        insertTemplate.Append(", {0}SessionID")
        insertTemplate.Append(", {0}MdeBelID")
        insertTemplate.Append(", {0}MdeBelPosID")
        insertTemplate.Append(", {0}MdeBelPosStID")
        insertTemplate.Append(", {0}PosIndex")
        insertTemplate.Append(", {0}Artikelnummer")
        insertTemplate.Append(", {0}EANNummer")
        insertTemplate.Append(", {0}AuspraegungID")
        insertTemplate.Append(", {0}Bezeichnung1")
        insertTemplate.Append(", {0}Bezeichnung2")
        insertTemplate.Append(", {0}Liefertermin")
        insertTemplate.Append(", {0}MdeErfassungBeginn")
        insertTemplate.Append(", {0}MdeErfassungEnde")
        insertTemplate.Append(", {0}MdeErfassungDauer")
        insertTemplate.Append(", {0}MdeErfassungPauseBeginn")
        insertTemplate.Append(", {0}MdeErfassungPauseEnde")
        insertTemplate.Append(", {0}MdeErfassungPauseDauer")
        insertTemplate.Append(", {0}Menge")
        insertTemplate.Append(", {0}Mengeneinheit")
        insertTemplate.Append(", {0}MengeArt")
        insertTemplate.Append(", {0}LagerplatzID")
        insertTemplate.Append(", {0}Einzelpreis")
        insertTemplate.Append(", {0}Rabatt")
        insertTemplate.Append(", {0}Rabattbetrag")
        insertTemplate.Append(", {0}Nachweispflicht")
        insertTemplate.Append(", {0}Chargenpflicht")
        insertTemplate.Append(", {0}Status")
        insertTemplate.Append(", {0}Gesamtpreis")
        insertTemplate.Append(", {0}HerkunftsLPKennung")
        insertTemplate.Append(", {0}MengeBasis")
        insertTemplate.Append(", {0}MengeBasisMin")
        insertTemplate.Append(", {0}MengeBasisMax")
        insertTemplate.Append(", {0}MengeVerarbeitet")
        insertTemplate.Append(", {0}SollbelegBelPosId")
        insertTemplate.Append(", {0}PosType")
        insertTemplate.Append(", {0}Ladungstraeger")
        insertTemplate.Append(", {0}FarbeID")
        insertTemplate.Append(", {0}FarbeIDHex")
        insertTemplate.Append(", {0}IstEinzelpreisManuell")
        insertTemplate.Append(", {0}StuecklistenTyp")
        insertTemplate.Append(", {0}MengeFaktor")
        insertTemplate.Append(", {0}IstErsatzartikel")
        insertTemplate.Append(", {0}MengeUmrechnung")
        insertTemplate.Append(", {0}MengeNKS")
        insertTemplate.Append(", {0}MengeBasiseinheit")
        insertTemplate.Append(", {0}MengeBasisNKS")
        'MdeBelegpostion
        insertTemplate.Append(", {0}Memo")
        insertTemplate.Append(", {0}MdeWarnungen")
        insertTemplate.Append(", {0}MdeFehler")
        ' The change number is part of the insert only in archive mode, matching the update
        ' template and the parameter fill.
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            insertTemplate.Append(", {0}AenderungsNr")
        End If
        ' RowGuid is listed only when the position already has one; otherwise the column is left
        ' out of the INSERT and the database fills it as it would any omitted column.
        If Not (String.IsNullOrEmpty(mdePos.RowGuid)) Then
            insertTemplate.Append(", {0}RowGuid")
        End If
        ' The placeholder goes in front of each field name, so both formatting passes prefix user
        ' fields the same way as the fixed columns.
        For Each userProp As UserDefinedField In mdePos.UserProperties
            insertTemplate.Append(", {0}")
            insertTemplate.Append(userProp.Name)
        Next
        Return insertTemplate.ToString
    End Function

    Private Shared Sub mdePosFillCommand(ByVal man As Mandant, _
                                         ByVal mdePos As MdeBelegPosition, _
                                         ByVal saveMode As MdeEnum.MDE_SAVE_MODE, _
                                         ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("MachineID", GetType(String), mdePos.MachineID)
        command.AppendInParameter("SessionID", GetType(Int32), mdePos.SessionId)
        command.AppendInParameter("MdeBelID", GetType(Int64), mdePos.MdeBelID)
        command.AppendInParameter("MdeBelPosID", GetType(Int32), mdePos.MdeBelPosId)
        command.AppendInParameter("MdeBelPosStID", GetType(Int32), mdePos.MdeBelPosStID)
        command.AppendInParameter("PosIndex", GetType(Int32), mdePos.PosIndex)
        command.AppendInParameter("Artikelnummer", GetType(String), mdePos.Artikelnummer)
        command.AppendInParameter("EANNummer", GetType(String), mdePos.EANNummer)
        command.AppendInParameter("AuspraegungID", GetType(Int32), mdePos.AuspraegungID)
        command.AppendInParameter("Bezeichnung1", GetType(String), mdePos.Bezeichnung1)
        command.AppendInParameter("Bezeichnung2", GetType(String), mdePos.Bezeichnung2)
        command.AppendInParameter("Menge", GetType(Decimal), mdePos.Menge)
        command.AppendInParameter("Mengeneinheit", GetType(String), mdePos.Mengeneinheit)
        command.AppendInParameter("MengeArt", GetType(Int16), mdePos.MengeArt)
        command.AppendInParameter("LagerplatzID", GetType(Int32), mdePos.LagerplatzID)
        command.AppendInParameter("Einzelpreis", GetType(Decimal), mdePos.Einzelpreis)
        command.AppendInParameter("Rabatt", GetType(Decimal), mdePos.Rabatt)
        command.AppendInParameter("Rabattbetrag", GetType(Decimal), mdePos.Rabattbetrag)
        command.AppendInParameter("Nachweispflicht", GetType(Int16), mdePos.Nachweispflicht)
        command.AppendInParameter("Chargenpflicht", GetType(Int16), mdePos.Chargenpflicht)
        command.AppendInParameter("Status", GetType(Int16), mdePos.Status)
        command.AppendInParameter("Gesamtpreis", GetType(Decimal), mdePos.Gesamtpreis)
        command.AppendInParameter("HerkunftsLPKennung", GetType(Int32), mdePos.HerkunftsLPKennung)
        command.AppendInParameter("MengeBasis", GetType(Decimal), mdePos.MengeBasis)
        command.AppendInParameter("MengeBasisMin", GetType(Decimal), mdePos.MengeBasisMin)
        command.AppendInParameter("MengeBasisMax", GetType(Decimal), mdePos.MengeBasisMax)
        command.AppendInParameter("MengeVerarbeitet", GetType(Decimal), mdePos.MengeVerarbeitet)
        command.AppendInParameter("SollbelegBelPosId", GetType(Int32), mdePos.SollbelegBelPosId)
        ' PosType is bound from lPosType.
        command.AppendInParameter("PosType", GetType(Int16), mdePos.lPosType)
        command.AppendInParameter("Ladungstraeger", GetType(String), mdePos.Ladungstraeger)
        command.AppendInParameter("FarbeID", GetType(Int32), mdePos.FarbeID)
        command.AppendInParameter("FarbeIDHex", GetType(String), mdePos.FarbeIDHex)
        ' The boolean flags are stored as Int16 through ConversionHelper.ToShort, the same as
        ' IstErsatzartikel below.
        command.AppendInParameter("IstEinzelpreisManuell", GetType(Int16), ConversionHelper.ToShort(mdePos.IstEinzelpreisManuell))
        command.AppendInParameter("StuecklistenTyp", GetType(Int16), mdePos.StuecklistenTyp)
        command.AppendInParameter("MengeFaktor", GetType(Decimal), mdePos.MengeFaktor)
        command.AppendInParameter("IstErsatzartikel", GetType(Int16), ConversionHelper.ToShort(mdePos.IstErsatzartikel))
        ' The property names differ from the column names here: MengeUmrechnung takes
        ' Umrechnungsfaktor, MengeNKS takes Dezimalstellen and MengeBasisNKS takes
        ' DezimalstellenBasis.
        command.AppendInParameter("MengeUmrechnung", GetType(Decimal), mdePos.Umrechnungsfaktor)
        command.AppendInParameter("MengeNKS", GetType(Int16), mdePos.Dezimalstellen)
        command.AppendInParameter("MengeBasiseinheit", GetType(String), mdePos.MengeBasisEinheit)
        command.AppendInParameter("MengeBasisNKS", GetType(Int16), mdePos.DezimalstellenBasis)
        'MdeBelegpostion
        command.AppendInParameter("Memo", GetType(String), mdePos.Memo)
        ' vbCrLf is passed to Warnungen and Fehler, and each result is stored as a single text
        ' value.
        command.AppendInParameter("MdeWarnungen", GetType(String), mdePos.Warnungen(vbCrLf))
        command.AppendInParameter("MdeFehler", GetType(String), mdePos.Fehler(vbCrLf))

        ' Each date column is written as NULL when DateTimeHelper.IsValidDateTime rejects the
        ' value, so a value that fails that check is never stored.
        If DateTimeHelper.IsValidDateTime(mdePos.Liefertermin) Then
            command.AppendInParameter("Liefertermin", GetType(DateTime), mdePos.Liefertermin)
        Else
            command.AppendInParameter("Liefertermin", GetType(DateTime), DBNull.Value)
        End If
        If DateTimeHelper.IsValidDateTime(mdePos.MdeErfassungBeginn) Then
            command.AppendInParameter("MdeErfassungBeginn", GetType(DateTime), mdePos.MdeErfassungBeginn)
        Else
            command.AppendInParameter("MdeErfassungBeginn", GetType(DateTime), DBNull.Value)
        End If
        If DateTimeHelper.IsValidDateTime(mdePos.MdeErfassungEnde) Then
            command.AppendInParameter("MdeErfassungEnde", GetType(DateTime), mdePos.MdeErfassungEnde)
        Else
            command.AppendInParameter("MdeErfassungEnde", GetType(DateTime), DBNull.Value)
        End If
        ' The durations are bound as Decimal on every call with no validity check, unlike the date
        ' columns around them.
        command.AppendInParameter("MdeErfassungDauer", GetType(Decimal), mdePos.MdeErfassungDauer)
        If DateTimeHelper.IsValidDateTime(mdePos.MdeErfassungPauseBeginn) Then
            command.AppendInParameter("MdeErfassungPauseBeginn", GetType(DateTime), mdePos.MdeErfassungPauseBeginn)
        Else
            command.AppendInParameter("MdeErfassungPauseBeginn", GetType(DateTime), DBNull.Value)
        End If
        If DateTimeHelper.IsValidDateTime(mdePos.MdeErfassungPauseEnde) Then
            command.AppendInParameter("MdeErfassungPauseEnde", GetType(DateTime), mdePos.MdeErfassungPauseEnde)
        Else
            command.AppendInParameter("MdeErfassungPauseEnde", GetType(DateTime), DBNull.Value)
        End If
        command.AppendInParameter("MdeErfassungPauseDauer", GetType(Decimal), mdePos.MdeErfassungPauseDauer)
        ' This is bound only in archive mode, because only then do the templates reference
        ' @AenderungsNr.
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            command.AppendInParameter("AenderungsNr", GetType(Int32), mdePos.AenderungsNummer)
        End If
        ' RowGuid is bound on every call, but the insert text names it only when it is non-empty
        ' and the update text never does.
        command.AppendInParameter("RowGuid", GetType(String), mdePos.RowGuid)
        ' For each user field, a null or DBNull value is bound as NULL and any other value is
        ' converted to the column's type. Field types not listed in these cases add no parameter.
        For Each userProp As UserDefinedField In mdePos.UserProperties
            Select Case userProp.Typ
                Case UserDefinedFieldType.tdLookup, UserDefinedFieldType.tdShort
                    If userProp.Value Is DBNull.Value Or userProp.Value Is Nothing Then
                        command.AppendInParameter(userProp.Name, GetType(Short), DBNull.Value)
                    Else
                        command.AppendInParameter(userProp.Name, GetType(Short), ConversionHelper.ToInt16(userProp.Value))
                    End If
                Case UserDefinedFieldType.tdInteger
                    If userProp.Value Is DBNull.Value Or userProp.Value Is Nothing Then
                        command.AppendInParameter(userProp.Name, GetType(Int16), DBNull.Value)
                    Else
                        command.AppendInParameter(userProp.Name, GetType(Int32), ConversionHelper.ToInt32(userProp.Value))
                    End If
                Case UserDefinedFieldType.tdDouble
                    If userProp.Value Is DBNull.Value Or userProp.Value Is Nothing Then
                        command.AppendInParameter(userProp.Name, GetType(Decimal), DBNull.Value)
                    Else
                        command.AppendInParameter(userProp.Name, GetType(Decimal), ConversionHelper.ToDecimal(userProp.Value))
                    End If
                ' Date fields use IsValidDate rather than a null test, so any value that fails
                ' that check, null included, is bound as NULL.
                Case UserDefinedFieldType.tdDate
                    If Not (DateTimeHelper.IsValidDate(userProp.Value)) Then
                        command.AppendInParameter(userProp.Name, GetType(DateTime), DBNull.Value)
                    Else
                        command.AppendInParameter(userProp.Name, GetType(DateTime), ConversionHelper.ToDateTime(userProp.Value))
                    End If
                Case UserDefinedFieldType.tdText
                    If userProp.Value Is DBNull.Value Or userProp.Value Is Nothing Then
                        command.AppendInParameter(userProp.Name, GetType(String), DBNull.Value)
                    Else
                        command.AppendInParameter(userProp.Name, GetType(String), ConversionHelper.ToString(userProp.Value))
                    End If
            End Select
        Next

    End Sub


#End Region

    ''' <summary>
    ''' Builds an upsert batch of the form "IF NOT EXISTS (SELECT 1 FROM table WHERE key) BEGIN
    ''' INSERT ... END ELSE BEGIN UPDATE table SET ... WHERE key END". The same whereClause drives
    ''' both the existence check and the UPDATE, so a row is inserted only when no row has this key;
    ''' otherwise every listed column of that row is overwritten.
    ''' </summary>
    Public Shared Function SaveCommand(ByVal man As Mandant, _
                                       ByVal mdePos As MdeBelegPosition, _
                                       ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
        Dim insertClause As New StringBuilder()
        Dim updateClause As New StringBuilder()
        'Insert
        Dim whereClause As StringBuilder = getClauseMdePos(man, mdePos, saveMode)
        insertClause.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", getTableName(saveMode), whereClause.ToString)
        insertClause.Append(" BEGIN ")
        insertClause.AppendFormat(" INSERT INTO {0} ( ", getTableName(saveMode))
        ' The template is built twice, formatted once with "" for column names and once with "@"
        ' for parameter names. Both come from the same method, so the columns and the values
        ' always line up in the same order.
        insertClause.Append(String.Format(mdePosInsertTemplate(mdePos, saveMode), ""))
        insertClause.Append(") VALUES (")
        insertClause.Append(String.Format(mdePosInsertTemplate(mdePos, saveMode), "@"))
        insertClause.Append(")")
        insertClause.Append(" END ")

        'Update
        insertClause.Append(" ELSE ")
        insertClause.Append(" BEGIN ")
        insertClause.AppendFormat(" UPDATE {0} SET  ", getTableName(saveMode))
        insertClause.Append(mdePosUpdateTemplate(mdePos, saveMode))
        ' The StringBuilder is formatted through its ToString, so this WHERE text is the same text
        ' the existence check used.
        insertClause.AppendFormat(" WHERE {0}", whereClause)
        insertClause.Append(" END ")
        'Command bauen
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(insertClause.ToString, True)
        mdePosFillCommand(man, mdePos, saveMode, command)
        Dim resumee As Boolean = False
        Return command
    End Function

    ''' <summary>
    ''' Returns SQL text, not a command, so no parameters are bound; all key values are written into
    ''' the text itself.
    ''' </summary>
    Public Shared Function MdeBelegPositionenSelect(ByVal man As Mandant, _
                                                    ByVal mdeBeleg As MdeBeleg, _
                                                    ByVal saveMode As MdeEnum.MDE_SAVE_MODE, _
                                                    ByVal aenderungsNummer As Integer) As String
        Dim template As New StringBuilder()
        ' STANDARD is passed here so the document's own AenderungsNummer is never added. In
        ' archive mode the aenderungsNummer argument is used instead: with 4, the query reads that
        ' document's rows with AenderungsNr=4 from abaMdeArchivBelPos, whatever
        ' mdeBeleg.AenderungsNummer holds.
        Dim whereClause As StringBuilder = getClauseMdeBeleg(man, mdeBeleg, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD)
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            whereClause.AppendFormat(" AND (AenderungsNr={0})", aenderungsNummer)
        End If
        Dim orderClause As New StringBuilder()
        orderClause.Append("MdeBelPosId, MdeBelPosStId")
        ' READUNCOMMITTED lets the read go ahead without waiting on locks and may return rows from
        ' transactions that have not yet committed. Rows sharing an MdeBelPosId are ordered by
        ' MdeBelPosStId.
        template.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1} ORDER BY {2}", getTableName(saveMode), whereClause.ToString, orderClause.ToString)
        Return template.ToString
    End Function


    Public Shared Function UpdateSollBelegPositionFarbeCommand(ByVal man As Mandant, _
                                      ByVal mdePos As MdeBelegPosition, _
                                      ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
        Dim clause As New StringBuilder()
        'Update
        Dim whereClause As StringBuilder = getClauseMdePos(man, mdePos, saveMode)

        clause.AppendFormat("UPDATE {0} SET FarbeID = @FarbeID, FarbeIDHex = @FarbeIDHex WHERE {1}", getTableName(saveMode), whereClause.ToString)
        'Command bauen
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(clause.ToString, True)
        command.AppendInParameter("FarbeID", GetType(Int32), mdePos.FarbeID)
        command.AppendInParameter("FarbeIDHex", GetType(String), mdePos.FarbeIDHex)
        Return command
    End Function

End Class
