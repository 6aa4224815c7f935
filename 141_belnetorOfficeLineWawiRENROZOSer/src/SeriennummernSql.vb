' Builds SQL text and unexecuted commands for the tables abaSeriennummern,
' abaSeriennummernWareneinsatz and abaPpsFaBelegePositionenSerienNr. Most serial-number reads and
' writes find their row through SeriennummerClause, which matches on client, article number,
' variant ID and serial number. It returns the DynamicSql text of a throwaway command so that text
' can be placed inside a larger statement. The two save methods emit an IF NOT EXISTS … INSERT …
' ELSE UPDATE statement. Its column, value and SET lists come from private template helpers, and a
' fill helper then binds one parameter for each @name placeholder. The select methods return plain
' strings, while the save, update and delete methods return IGenericCommand objects for the caller
' to run.
Imports System.Text
Imports belnetor.OfficeLine.Integration.Seriennummern
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class SeriennummernSql
    ''' <summary>
    ''' The three IDs are integers formatted straight into the text, so this query needs no
    ''' parameters. WITH (ReadUncommitted) reads without waiting for locks held by other
    ''' transactions, so rows not yet committed can be returned.
    ''' </summary>
    Friend Shared Function SollSeriennummernSelect(ByVal man As Mandant, ByVal belID As Integer, ByVal belPosId As Integer) As String
        Dim strSql As New StringBuilder

        strSql.Append("SELECT * FROM abaPpsFaBelegePositionenSerienNr WITH (ReadUncommitted)")
        strSql.AppendFormat(" WHERE Mandant = {0} AND BelID = {1} AND BelPosId = {2}", man.Id, belID, belPosId)

        Return strSql.ToString
    End Function

    ''' <summary>
    ''' Takes the four key values from a SeriennummernItem. SaveSeriennummernCommand uses this
    ''' overload, and its later fill step binds parameters with the same four names.
    ''' </summary>
    Public Shared Function SeriennummerClause(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem) As String
        Return SeriennummerClause(man, seriennummernItem.Artikelnummer, seriennummernItem.AuspraegungID, seriennummernItem.Seriennummer)
    End Function

    ''' <summary>
    ''' The command here only binds the four values to their @ names and is never executed. Its
    ''' DynamicSql text is returned and used by callers as the body of a WHERE clause, with Mandant
    ''' bound as Int16 from man.Id.
    ''' </summary>
    Public Shared Function SeriennummerClause(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal serienNr As String) As String
        Dim strSqlWhere As New StringBuilder
        strSqlWhere.Append("Mandant = @Mandant AND Artikelnummer = @Artikelnummer" & " AND AuspraegungID = @AuspraegungID AND Seriennummer = @Seriennummer")
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(strSqlWhere.ToString)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), artikel)
        command.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        command.AppendInParameter("Seriennummer", GetType(String), serienNr)
        Return command.DynamicSql
    End Function

    ''' <summary>
    ''' Returns every goods-usage row recorded for one serial number, matched by the same four-part
    ''' key as the serial row itself.
    ''' </summary>
    Friend Shared Function SeriennummernWareneinsatzSelect(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal serienNr As String) As String
        Dim strSqlWhere As New StringBuilder
        Dim strSql As New StringBuilder

        strSqlWhere.Append(SeriennummerClause(man, artikel, auspraegungId, serienNr))

        strSql.AppendFormat("SELECT * FROM abaSeriennummernWareneinsatz WITH (ReadUncommitted) WHERE {0}", strSqlWhere.ToString)
        Return strSql.ToString
    End Function

    Friend Shared Function SeriennummerSelect(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal serienNr As String) As String
        Dim strSqlWhere As New StringBuilder
        Dim strSql As New StringBuilder

        strSqlWhere.Append(SeriennummerClause(man, artikel, auspraegungId, serienNr))

        strSql.AppendFormat("SELECT * FROM abaSeriennummern WITH (ReadUncommitted) WHERE {0}", strSqlWhere.ToString)
        Return strSql.ToString
    End Function

    ''' <summary>
    ''' Selects only the machine-number user field of the matching serial row, read without waiting
    ''' for locks.
    ''' </summary>
    Friend Shared Function SeriennummerArbeitspatzSelect(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal serienNr As String) As String
        Dim strSql As New StringBuilder

        strSql.AppendFormat("SELECT {0} FROM abaSeriennummern WITH (ReadUncommitted)", UserFields.USERFIELD_SERIENNUMMERN_MASCHINENNR)
        strSql.AppendFormat(" WHERE {0} ", SeriennummerClause(man, artikel, auspraegungId, serienNr))

        Return strSql.ToString
    End Function

    ''' <summary>
    ''' Writes the machine-number user field of one serial row. The new value is placed in the text
    ''' as a literal through ToSqlString rather than as a parameter, and the row is chosen by the
    ''' SeriennummerClause key.
    ''' </summary>
    Friend Shared Function SeriennummerArbeitspatzSetzenCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal serienNr As String, ByVal arbeitspatz As String) As IGenericCommand
        Dim ret As IGenericCommand
        Dim strSql As New StringBuilder

        strSql.Append("UPDATE abaSeriennummern")
        strSql.AppendFormat(" SET {0} = {1}", UserFields.USERFIELD_SERIENNUMMERN_MASCHINENNR, arbeitspatz.ToSqlString)
        strSql.Append(" FROM abaSeriennummern")
        strSql.AppendFormat(" WHERE {0} ", SeriennummerClause(man, artikel, auspraegungId, serienNr))

        ret = man.MainDevice.GenericConnection.CreateSqlStringCommand(strSql.ToString, True)
        Return ret
    End Function

    ''' <summary>
    ''' Upsert of one serial row. If no row matches the four-part key, the INSERT branch runs;
    ''' otherwise the UPDATE branch runs, and both branches use the same sqlWhere text.
    ''' </summary>
    Friend Shared Function SaveSeriennummernCommand(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem) As IGenericCommand
        Dim strSql As New StringBuilder
        'clause
        Dim sqlWhere = SeriennummerClause(man, seriennummernItem)
        'IF
        strSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM abaSeriennummern WHERE {0})", sqlWhere)
        strSql.Append(" BEGIN ")
        'INSERT
        strSql.Append(" INSERT INTO abaSeriennummern ( ")
        ' Both lists come from one template. With a single user property USER_Sperrgrund, this
        ' call yields " Mandant, Artikelnummer, AuspraegungID, Seriennummer, Langtext, Charge,
        ' USER_Sperrgrund". The call two lines down yields the same list with every name prefixed
        ' by @, so columns and values line up.
        strSql.Append(String.Format(seriennummernSqlInsertCommandTemplate(seriennummernItem), ""))
        strSql.Append(") VALUES (")
        strSql.Append(String.Format(seriennummernSqlInsertCommandTemplate(seriennummernItem), "@"))
        strSql.Append(")")
        'END
        strSql.Append(" END ")
        'ELSE
        strSql.Append(" ELSE ")
        strSql.Append(" BEGIN ")
        'UPDATE
        strSql.AppendFormat(" UPDATE abaSeriennummern SET ")
        ' The UPDATE branch changes only Langtext, Charge and the user fields. The four key
        ' columns keep the values matched by sqlWhere.
        strSql.Append(seriennummernSqlUpdateCommandText(seriennummernItem))
        strSql.AppendFormat(" WHERE {0}", sqlWhere)
        'END
        strSql.Append(" END ")

        ' Parameters are bound only after the whole text is built. seriennummernFillCommand must
        ' supply every @ name used above, including the four inside sqlWhere.
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(strSql.ToString, True)
        seriennummernFillCommand(man, seriennummernItem, command)
        Return command
    End Function

    ''' <summary>
    ''' Same upsert pattern for a goods-usage row, keyed on client, MachineID and WareneinsatzID.
    ''' The key is written here with @ names instead of coming from SeriennummerClause, so its
    ''' values come only from the fill step.
    ''' </summary>
    Friend Shared Function SaveSeriennummernWareneinsatzCommand(ByVal man As Mandant, ByVal wareneinsatzSerienNr As SeriennummernWareneinsatz) As IGenericCommand
        Dim strSql As New StringBuilder
        'clause
        Dim sqlWhere = "Mandant = @Mandant" & " AND MachineID = @MachineID" & " AND WareneinsatzID = @WareneinsatzID"
        'IF
        strSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM abaSeriennummernWareneinsatz WHERE {0})", sqlWhere)
        strSql.Append(" BEGIN ")
        'INSERT
        strSql.Append(" INSERT INTO abaSeriennummernWareneinsatz ( ")
        strSql.Append(String.Format(seriennummernWareneinsatzSqlInsertCommandTemplate(), ""))
        strSql.Append(") VALUES (")
        strSql.Append(String.Format(seriennummernWareneinsatzSqlInsertCommandTemplate(), "@"))
        strSql.Append(")")
        'END
        strSql.Append(" END ")
        'ELSE
        strSql.Append(" ELSE ")
        strSql.Append(" BEGIN ")
        'UPDATE
        strSql.AppendFormat(" UPDATE abaSeriennummernWareneinsatz SET ")
        strSql.Append(seriennummernWareneinsatzSqlUpdateCommandText())
        strSql.AppendFormat(" WHERE {0}", sqlWhere)
        'END
        strSql.Append(" END ")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(strSql.ToString, True)
        ' The fill step can first assign MachineID and WareneinsatzID on the passed object and
        ' then binds those values as the key.
        seriennummernWareneinsatzFillCommand(man, wareneinsatzSerienNr, command)
        Return command
    End Function

    ''' <summary>
    ''' Deletes the serial rows matching the four-part key and returns the command without running
    ''' it.
    ''' </summary>
    Friend Shared Function SeriennummernDelete(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal serienNr As String) As IGenericCommand
        Dim strSql As New StringBuilder

        strSql.Append("DELETE FROM abaSeriennummern")
        strSql.AppendFormat(" WHERE {0}", SeriennummerClause(man, artikel, auspraegungId, serienNr))

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(strSql.ToString, True)
        Return command
    End Function

    ''' <summary>
    ''' {0} is the name prefix: it is empty for the column list and @ for the value list. The user
    ''' properties are appended by name after the six fixed columns.
    ''' </summary>
    Private Shared Function seriennummernSqlInsertCommandTemplate(ByVal seriennummernItem As SeriennummernItem) As String
        Dim strSql As New StringBuilder
        strSql.Append(" {0}Mandant")
        strSql.Append(", {0}Artikelnummer")
        strSql.Append(", {0}AuspraegungID")
        strSql.Append(", {0}Seriennummer")
        strSql.Append(", {0}Langtext")
        strSql.Append(", {0}Charge")
        For Each uf In seriennummernItem.UserProperties
            strSql.Append(", {0}")
            strSql.Append(uf.Name)
        Next
        Return strSql.ToString
    End Function

    ''' <summary>
    ''' Fixed list of 18 columns, formatted the same two ways as the serial template so that columns
    ''' and values stay in the same order.
    ''' </summary>
    Private Shared Function seriennummernWareneinsatzSqlInsertCommandTemplate() As String
        Dim strSql As New StringBuilder
        strSql.Append(" {0}Mandant")
        strSql.Append(", {0}MachineID")
        strSql.Append(", {0}WareneinsatzID")
        strSql.Append(", {0}Artikelnummer")
        strSql.Append(", {0}AuspraegungID")
        strSql.Append(", {0}Seriennummer")
        strSql.Append(", {0}WEArtikelnummer")
        strSql.Append(", {0}WEAuspraegungID")
        strSql.Append(", {0}WESeriennummer")
        strSql.Append(", {0}Bemerkungen")
        strSql.Append(", {0}Datum")
        strSql.Append(", {0}StatusBearbeiter")
        strSql.Append(", {0}StatusDatum")
        strSql.Append(", {0}FABelID")
        strSql.Append(", {0}Arbeitsplatznummer")
        strSql.Append(", {0}RueckmeldungId")
        strSql.Append(", {0}MachineIdCharge")
        strSql.Append(", {0}WareneinsatzIdCharge")

        Return strSql.ToString
    End Function

    Private Shared Function seriennummernSqlUpdateCommandText(ByVal seriennummernItem As SeriennummernItem) As String
        Dim updateText As New StringBuilder
        updateText.Append(" Langtext = @Langtext")
        updateText.Append(", Charge = @Charge")
        For Each uf In seriennummernItem.UserProperties
            updateText.AppendFormat(", {0} = @{0}", uf.Name)
        Next
        Return updateText.ToString
    End Function

    ''' <summary>
    ''' Sets 15 columns, which is every column in the insert list except the key columns Mandant,
    ''' MachineID and WareneinsatzID; those appear only in the WHERE clause.
    ''' </summary>
    Private Shared Function seriennummernWareneinsatzSqlUpdateCommandText() As String

        Dim strSql As New StringBuilder

        strSql.Append(" Artikelnummer = @Artikelnummer")
        strSql.Append(", AuspraegungID = @AuspraegungID")
        strSql.Append(", Seriennummer = @Seriennummer")
        strSql.Append(", WEArtikelnummer = @WEArtikelnummer")
        strSql.Append(", WEAuspraegungID = @WEAuspraegungID")
        strSql.Append(", WESeriennummer = @WESeriennummer")
        strSql.Append(", Bemerkungen = @Bemerkungen")
        strSql.Append(", Datum = @Datum")
        strSql.Append(", StatusBearbeiter = @StatusBearbeiter")
        strSql.Append(", StatusDatum = @StatusDatum")
        strSql.Append(", FABelID = @FABelID")
        strSql.Append(", Arbeitsplatznummer = @Arbeitsplatznummer")
        strSql.Append(", RueckmeldungId = @RueckmeldungId")
        strSql.Append(", MachineIdCharge = @MachineIdCharge")
        strSql.Append(", WareneinsatzIdCharge = @WareneinsatzIdCharge")

        Return strSql.ToString
    End Function

    Private Shared Sub seriennummernFillCommand(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(System.String), seriennummernItem.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), seriennummernItem.AuspraegungID)
        command.AppendInParameter("Seriennummer", GetType(System.String), seriennummernItem.Seriennummer)
        command.AppendInParameter("Langtext", GetType(System.String), seriennummernItem.Langtext)
        command.AppendInParameter("Charge", GetType(System.String), seriennummernItem.Charge)

        For Each UserDef As UserDefinedField In seriennummernItem.UserProperties
            Select Case UserDef.Typ
                ' Integer16 and YesNo fields are both bound as Int16. A value that is Nothing or
                ' DBNull is bound as DBNull, so the column is stored as NULL.
                Case UserDefinedFieldType.Integer16, UserDefinedFieldType.YesNo
                    If UserDef.Value Is DBNull.Value Or UserDef.Value Is Nothing Then
                        command.AppendInParameter(UserDef.Name, GetType(Int16), DBNull.Value)
                    Else
                        command.AppendInParameter(UserDef.Name, GetType(Int16), ConversionHelper.ToInt16(UserDef.Value))
                    End If
                Case UserDefinedFieldType.Integer32
                    If UserDef.Value Is DBNull.Value Or UserDef.Value Is Nothing Then
                        command.AppendInParameter(UserDef.Name, GetType(Int16), DBNull.Value)
                    Else
                        command.AppendInParameter(UserDef.Name, GetType(Int32), ConversionHelper.ToInt32(UserDef.Value))
                    End If
                Case UserDefinedFieldType.Decimal
                    If UserDef.Value Is DBNull.Value Or UserDef.Value Is Nothing Then
                        command.AppendInParameter(UserDef.Name, GetType(Decimal), DBNull.Value)
                    Else
                        command.AppendInParameter(UserDef.Name, GetType(Decimal), ConversionHelper.ToDecimal(UserDef.Value))
                    End If
                Case UserDefinedFieldType.Date
                    ' Dates are tested with IsValidDate instead of a null check, so any value it
                    ' rejects is stored as NULL rather than converted.
                    If Not DateTimeHelper.IsValidDate(UserDef.Value) Then
                        command.AppendInParameter(UserDef.Name, GetType(DateTime), DBNull.Value)
                    Else
                        command.AppendInParameter(UserDef.Name, GetType(DateTime), ConversionHelper.ToDateTime(UserDef.Value))
                    End If
                Case UserDefinedFieldType.String
                    If UserDef.Value Is DBNull.Value Or UserDef.Value Is Nothing Then
                        command.AppendInParameter(UserDef.Name, GetType(String), DBNull.Value)
                    Else
                        command.AppendInParameter(UserDef.Name, GetType(String), ConversionHelper.ToString(UserDef.Value))
                    End If
            End Select

        Next
    End Sub

    ''' <summary>
    ''' Binds the goods-usage parameters and fills in missing key values on the passed object first,
    ''' so after saving the caller sees the key that was written.
    ''' </summary>
    Private Shared Sub seriennummernWareneinsatzFillCommand(ByVal man As Mandant, ByVal serienNrWareneinsatz As SeriennummernWareneinsatz, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        ' An empty or missing MachineID is replaced by the text <System>, and that value is kept
        ' on the object.
        If String.IsNullOrEmpty(serienNrWareneinsatz.MachineID) Then serienNrWareneinsatz.MachineID = "<System>"
        command.AppendInParameter("MachineID", GetType(System.String), serienNrWareneinsatz.MachineID)
        ' A WareneinsatzID of zero or below counts as not yet assigned. A new number is fetched
        ' from GetSeriennummernTan for abaSeriennummernWareneinsatz and stored on the object
        ' before binding, so the IF NOT EXISTS test runs with that new key.
        If serienNrWareneinsatz.WareneinsatzID <= 0 Then serienNrWareneinsatz.WareneinsatzID = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetSeriennummernTan(man, "abaSeriennummernWareneinsatz", 1)
        command.AppendInParameter("WareneinsatzID", GetType(Integer), serienNrWareneinsatz.WareneinsatzID)
        command.AppendInParameter("Artikelnummer", GetType(System.String), serienNrWareneinsatz.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), serienNrWareneinsatz.AuspraegungId)
        command.AppendInParameter("Seriennummer", GetType(System.String), serienNrWareneinsatz.Seriennummer)
        command.AppendInParameter("WEArtikelnummer", GetType(System.String), serienNrWareneinsatz.WEArtikelnummer)
        command.AppendInParameter("WEAuspraegungID", GetType(Integer), serienNrWareneinsatz.WEAuspraegungId)
        command.AppendInParameter("WESeriennummer", GetType(System.String), serienNrWareneinsatz.WESeriennummer)
        command.AppendInParameter("Bemerkungen", GetType(System.String), serienNrWareneinsatz.Bemerkungen)
        command.AppendInParameter("Datum", GetType(DateTime), serienNrWareneinsatz.Datum)
        command.AppendInParameter("StatusBearbeiter", GetType(System.String), serienNrWareneinsatz.StatusBearbeiter)
        command.AppendInParameter("StatusDatum", GetType(DateTime), serienNrWareneinsatz.StatusDatum)
        command.AppendInParameter("FABelID", GetType(System.Int32), serienNrWareneinsatz.FABelID)
        command.AppendInParameter("Arbeitsplatznummer", GetType(System.String), serienNrWareneinsatz.Arbeitsplatznummer)
        command.AppendInParameter("RueckmeldungId", GetType(Int32), serienNrWareneinsatz.RueckmeldungId)
        command.AppendInParameter("MachineIdCharge", GetType(System.String), serienNrWareneinsatz.MachineIdCharge)
        command.AppendInParameter("WareneinsatzIdCharge", GetType(Integer), serienNrWareneinsatz.WareneinsatzIdCharge)
    End Sub
End Class
