' Builds parameterised SQL commands and their parameter sets for pallet positions (serial numbers,
' colli, charges, print rows), for a feedback query and for load carriers attached to documents,
' MDE documents and pallets. Private template functions list column names, each prefixed with a
' {0} placeholder. Each template is formatted once with "" for the INSERT column list and once
' with "@" for the VALUES list, so columns and parameters always line up in the same order.
' Separate update texts hold only a SET clause. Private fill routines append the matching named
' input parameters, and print variants call the base fill and then add print-job, connection and
' barcode parameters. Public functions assemble whole statements, create the command through
' man.MainDevice.GenericConnection and bind parameters, with save commands written as an IF NOT
' EXISTS insert-else-update batch.
Imports belnetor.OfficeLine.Integration

Imports Renlarex.Core
Imports Renlarex.Core.Tools.Expression
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine

Imports System.Text

Partial Public Class SqlPaletten

    ''' <summary>
    ''' Table for load carriers on documents whose Erfassungsart is Eingang; the Beleg delete and
    ''' save commands pick it, and every other Erfassungsart goes to the VK table on the next line.
    ''' </summary>
    Public Const TABLE_LADUNGSTRAEGER_EK As String = "abaEKLadungstraeger"
    Public Const TABLE_LADUNGSTRAEGER_VK As String = "abaVKLadungstraeger"
    ''' <summary>
    ''' Single table for load carriers of MDE documents whatever their direction; its rows are
    ''' identified by machine, session and MDE document instead of BelId.
    ''' </summary>
    Public Const TABLE_LADUNGSTRAEGER_MDE As String = "abaMdeBelegeLadungstraeger"

#Region "Private"

#Region "Druck"

    ''' <summary>
    ''' Adds to the base charge parameters the print-job id, sub id, connection id and the expiry
    ''' date and charge as texts in up to three barcode shapes: the resource prefix joined directly
    ''' to the value, the prefix in parentheses before the value for the readable line, and for the
    ''' charge a form ending in Chr of a further resource. Parameter names must not repeat those the
    ''' base fill already appended.
    ''' </summary>
    Private Shared Sub palettePositionChargePrintFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal charge As Charge, ByVal druckJobID As Integer, ByVal druckJobIdSubID As Integer, ByVal verfallsdatum As DateTime, ByVal command As IGenericCommand)
        palettePositionChargeFillCommand(man, palettePos, charge, command)
        command.AppendInParameter("DruckJobId", GetType(Int32), druckJobID)
        command.AppendInParameter("ID", GetType(Int32), druckJobIdSubID)
        command.AppendInParameter("ConnID", GetType(Int32), man.MultiUserServiceMain.ConnectionId)
        command.AppendInParameter("Verfallsdatum", GetType(DateTime), verfallsdatum)
        ' Display form with two-digit day, month and year separated by dots; the barcode
        ' parameters below instead use six digits in year, month, day order with no separators, so
        ' the two formats must not be swapped.
        command.AppendInParameter("VerfallsdatumFormatiert", GetType(String), verfallsdatum.ToString("dd.MM.yy"))
        command.AppendInParameter("VerfallsdatumBarcode", GetType(String), My.Resources.AIElementVerfallsdatum + verfallsdatum.ToString("yyMMdd"))
        command.AppendInParameter("VerfallsdatumBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementVerfallsdatum, verfallsdatum.ToString("yyMMdd")))
        command.AppendInParameter("ChargeBarcode", GetType(String), My.Resources.AIElementCharge + charge.Charge)
        command.AppendInParameter("ChargeBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementCharge, charge.Charge))
        ' The trailing character is produced by Chr from the resource value, so that resource must
        ' convert to a character code Chr accepts.
        command.AppendInParameter("ChargeBarcodeFNC1", GetType(String), My.Resources.AIElementCharge + charge.Charge + Chr(My.Resources.AIElementFNC1CharacterASCII))
    End Sub

    ''' <summary>
    ''' Appends exactly the nine parameters named by chargenwechselPrintSqlInsertCommandTemplate;
    ''' charge1 must not be Nothing, while charge2 may be absent.
    ''' </summary>
    Private Shared Sub chargenwechselPrintFillCommand(ByVal man As Mandant, ByVal charge1 As ChargenEintrag, ByVal charge2 As ChargenEintrag, ByVal versandeinheit As String, ByVal belegjahr As Short, ByVal command As IGenericCommand)
        command.AppendInParameter("ConnID", GetType(Int32), man.MultiUserServiceMain.ConnectionId)
        ' The charge column and the Extern column are both taken from the same charge text through
        ' Parse with the separator "::", using index 1 for the charge and index 2 for Extern.
        command.AppendInParameter("Charge1", GetType(String), Parse(charge1.Charge, 1, "::"))
        command.AppendInParameter("Charge1Menge", GetType(Decimal), charge1.Menge)
        command.AppendInParameter("Charge1Extern", GetType(String), Parse(charge1.Charge, 2, "::"))
        If (charge2 IsNot Nothing) Then
            command.AppendInParameter("Charge2", GetType(String), Parse(charge2.Charge, 1, "::"))
            command.AppendInParameter("Charge2Menge", GetType(Decimal), charge2.Menge)
            command.AppendInParameter("Charge2Extern", GetType(String), Parse(charge2.Charge, 2, "::"))
        Else
            command.AppendInParameter("Charge2", GetType(String), "<keine>")
            command.AppendInParameter("Charge2Menge", GetType(Decimal), 0)
            command.AppendInParameter("Charge2Extern", GetType(String), "")
        End If
        ' versandeinheit arrives as a String but is declared Int64 here, so it must hold numeric
        ' text the provider can convert.
        command.AppendInParameter("Versandeinheit", GetType(Int64), versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), belegjahr)
    End Sub

    ''' <summary>
    ''' Binds the pallet position key (Mandant, Versandeinheit, Belegjahr, StId) plus charge,
    ''' quantity and the charge's three ordering numbers; palettePositionChargePrintFillCommand
    ''' reuses it and appends its own parameters on top.
    ''' </summary>
    Private Shared Sub palettePositionChargeFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal charge As Charge, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("Charge", GetType(String), charge.Charge)
        command.AppendInParameter("Menge", GetType(Decimal), charge.Menge)

        command.AppendInParameter("AnzeigeIndex", GetType(Int32), charge.AnzeigeIndex)
        command.AppendInParameter("LfdNummerInCharge", GetType(Int32), charge.LfdNummerInCharge)
        command.AppendInParameter("LfdNummerInArtikelCharge", GetType(Int32), charge.LfdNummerInArtikelCharge)
    End Sub

#End Region

#Region "Palettenpositionen Seriennummern - Command.Text Generierung"

    ''' <summary>
    ''' Column list for the serial-number insert: formatting with an empty string drops the
    ''' placeholder, so "{0}Mandant, {0}Versandeinheit" becomes "Mandant, Versandeinheit".
    ''' </summary>
    Private Shared Function palettePositionSerienNrSqlInsertCommandFields() As String
        Return String.Format(palettePositionSerienNrSqlInsertCommandTemplate, "")
    End Function

    ''' <summary>
    ''' Returns an unformatted template, the six base columns plus six print columns each still
    ''' carrying {0}, for the caller to format with "" and with "@"; the six names added match those
    ''' appended by palettePositionSerienNrPrintFillCommand.
    ''' </summary>
    Private Shared Function palettePositionSerienNrPrintSqlInsertCommandTemplate() As String
        Dim Text As New StringBuilder
        Text.Append(palettePositionSerienNrSqlInsertCommandTemplate)
        Text.Append(", {0}DruckJobId")
        Text.Append(", {0}ID")
        Text.Append(", {0}ConnID")
        Text.Append(", {0}SeriennummerBarcode")
        Text.Append(", {0}SeriennummerBarcodeFormatiert")
        Text.Append(", {0}SeriennummerBarcodeFNC1")

        Return Text.ToString
    End Function

    ''' <summary>
    ''' Unlike the other templates this one has no Mandant column and starts with ConnID; its nine
    ''' names match chargenwechselPrintFillCommand one for one.
    ''' </summary>
    Private Shared Function chargenwechselPrintSqlInsertCommandTemplate() As String
        Dim Text As New StringBuilder

        Text.Append("{0}ConnID")
        Text.Append(", {0}Charge1")
        Text.Append(", {0}Charge1Menge")
        Text.Append(", {0}Charge1Extern")
        Text.Append(", {0}Charge2")
        Text.Append(", {0}Charge2Menge")
        Text.Append(", {0}Charge2Extern")
        Text.Append(", {0}Versandeinheit")
        Text.Append(", {0}Belegjahr")
        Return Text.ToString
    End Function
    Private Shared Function palettePositionSerienNrSqlInsertCommandValues() As String
        Return String.Format(palettePositionSerienNrSqlInsertCommandTemplate, "@")
    End Function

#Region "Inventur"

    ''' <summary>
    ''' Inventory variant, built from the template that has no Menge column.
    ''' </summary>
    Private Shared Function palettePositionSerienNrInventurSqlInsertCommandFields() As String
        Return String.Format(palettePositionSerienNrInventurSqlInsertCommandTemplate, "")
    End Function

    Private Shared Function palettePositionSerienNrInventurSqlInsertCommandValues() As String
        Return String.Format(palettePositionSerienNrInventurSqlInsertCommandTemplate, "@")
    End Function

#End Region

    ''' <summary>
    ''' One column order feeds both the Fields and the Values list; adding or removing a column here
    ''' changes both at once and needs a matching parameter in palettePositionSerienNrFillCommand.
    ''' </summary>
    Private Shared Function palettePositionSerienNrSqlInsertCommandTemplate() As String
        Dim Text As New StringBuilder

        Text.Append("{0}Mandant")
        Text.Append(", {0}Versandeinheit")
        Text.Append(", {0}Belegjahr")
        Text.Append(", {0}StID")
        Text.Append(", {0}Seriennummer")
        Text.Append(", {0}Menge")

        Return Text.ToString
    End Function

    ''' <summary>
    ''' Serial-number template minus Menge, paired with palettePositionSerienNrInventurFillCommand,
    ''' which appends no Menge parameter.
    ''' </summary>
    Private Shared Function palettePositionSerienNrInventurSqlInsertCommandTemplate() As String
        Dim Text As New StringBuilder

        Text.Append("{0}Mandant")
        Text.Append(", {0}Versandeinheit")
        Text.Append(", {0}Belegjahr")
        Text.Append(", {0}StID")
        Text.Append(", {0}Seriennummer")

        Return Text.ToString
    End Function

#End Region

#Region "Palettenpositionen Colli - Command.Text Generierung"

    Private Shared Function palettePositionColliSqlInsertCommandFields() As String
        Return String.Format(palettePositionColliSqlInsertCommandTemplate, "")
    End Function

    Private Shared Function palettePositionColliSqlInsertCommandValues() As String
        Return String.Format(palettePositionColliSqlInsertCommandTemplate, "@")
    End Function

    ''' <summary>
    ''' Colli row on a pallet position; GRAI and Menge are the only columns the update text below
    ''' changes.
    ''' </summary>
    Private Shared Function palettePositionColliSqlInsertCommandTemplate() As String
        Dim Text As New StringBuilder

        Text.Append("{0}Mandant")
        Text.Append(", {0}Versandeinheit")
        Text.Append(", {0}Belegjahr")
        Text.Append(", {0}StID")
        Text.Append(", {0}ColliID")
        Text.Append(", {0}GRAI")
        Text.Append(", {0}Menge")

        Return Text.ToString
    End Function

    ''' <summary>
    ''' SET clause only, starting with a space and holding no UPDATE or WHERE, so the caller
    ''' supplies the table name and the row filter.
    ''' </summary>
    Private Shared Function palettePositionColliSqlUpdateCommandText() As String
        Dim Text As New StringBuilder

        Text.Append(" GRAI = @GRAI")
        Text.Append(", Menge = @Menge")

        Return Text.ToString
    End Function

#End Region

#Region "Palettenpositionen Colli & Charge - Command.Text Generierung"

    Private Shared Function palettePositionColliChargeSqlInsertCommandFields() As String
        Return String.Format(palettePositionColliChargeSqlInsertCommandTemplate, "")
    End Function

    Private Shared Function palettePositionColliChargeSqlInsertCommandValues() As String
        Return String.Format(palettePositionColliChargeSqlInsertCommandTemplate, "@")
    End Function

    ''' <summary>
    ''' Colli-charge row, identified by pallet position, colli and charge, with Menge as the only
    ''' column the update text changes.
    ''' </summary>
    Private Shared Function palettePositionColliChargeSqlInsertCommandTemplate() As String
        Dim Text As New StringBuilder

        Text.Append("{0}Mandant")
        Text.Append(", {0}Versandeinheit")
        Text.Append(", {0}Belegjahr")
        Text.Append(", {0}StID")
        Text.Append(", {0}ColliID")
        Text.Append(", {0}Charge")
        Text.Append(", {0}Menge")

        Return Text.ToString
    End Function

    Private Shared Function palettePositionColliChargeSqlUpdateCommandText() As String
        Dim Text As New StringBuilder

        Text.Append(" Menge = @Menge")

        Return Text.ToString
    End Function

#End Region

#Region "Beleg-Ladungsträger - Command.Text Generierung"

    ''' <summary>
    ''' The leading space in " {0}Mandant" carries into both the Fields and the Values list. When
    ''' TRFS is 1, BuchungID and Artikelnummer drop out here and in the update text under the same
    ''' condition, so the parameter filling must match that build setting.
    ''' </summary>
    Private Shared Function BelegLadungstraegerContainerSqlInsertCommandTemplate() As String
        Dim Text As New StringBuilder

        Text.Append(" {0}Mandant")
        Text.Append(", {0}BelId")
        Text.Append(", {0}Ladungstraeger")
        Text.Append(", {0}Verursacher")
        Text.Append(", {0}Typ")
        Text.Append(", {0}Anzahl")
        Text.Append(", {0}AnzahlFaktor")
        Text.Append(", {0}Berechnungsart")

#If TRFS <> 1 Then
        Text.Append(", {0}BuchungID")
        Text.Append(", {0}Artikelnummer")
#End If

        Return Text.ToString
    End Function

    ''' <summary>
    ''' Sets every template column that is not part of the save command's WHERE key (Mandant, BelId,
    ''' Verursacher, Typ, Ladungstraeger), so an update never changes which row it addresses.
    ''' </summary>
    Private Shared Function BelegLadungstraegerContainerSqlUpdateCommandText() As String
        Dim Text As New StringBuilder

        Text.Append(" Anzahl = @Anzahl")
        Text.Append(", AnzahlFaktor = @AnzahlFaktor")
        Text.Append(", Berechnungsart = @Berechnungsart")

#If TRFS <> 1 Then
        Text.Append(", BuchungID = @BuchungID")
        Text.Append(", Artikelnummer = @Artikelnummer")
#End If

        Return Text.ToString
    End Function


    Private Shared Function BelegLadungstraegerContainerSqlInsertCommandFields() As String
        Return String.Format(BelegLadungstraegerContainerSqlInsertCommandTemplate, "")
    End Function

    Private Shared Function BelegLadungstraegerContainerSqlInsertCommandValues() As String
        Return String.Format(BelegLadungstraegerContainerSqlInsertCommandTemplate, "@")
    End Function

#End Region

#Region "MDE-Belege Ladungsträger - Command.Text Generierung"

    Private Shared Function MdeBelegLadungstraegerContainerSqlInsertCommandFields() As String
        Return String.Format(MdeBelegLadungstraegerContainerSqlInsertCommandTemplate, "")
    End Function

    Private Shared Function MdeBelegLadungstraegerContainerSqlInsertCommandValues() As String
        Return String.Format(MdeBelegLadungstraegerContainerSqlInsertCommandTemplate, "@")
    End Function

    ''' <summary>
    ''' Seven columns; the save command's WHERE covers the other six, leaving Anzahl as the only
    ''' value an update changes.
    ''' </summary>
    Private Shared Function MdeBelegLadungstraegerContainerSqlInsertCommandTemplate() As String
        Dim Text As New StringBuilder

        Text.Append(" {0}Mandant")
        Text.Append(", {0}MachineID")
        Text.Append(", {0}SessionID")
        Text.Append(", {0}MdeBelID")
        Text.Append(", {0}Ladungstraeger")
        Text.Append(", {0}Verursacher")
        Text.Append(", {0}Anzahl")

        Return Text.ToString
    End Function

    Private Shared Function MdeBelegLadungstraegerContainerSqlUpdateCommandText() As String
        Dim Text As New StringBuilder

        Text.Append(" Anzahl = @Anzahl ")

        Return Text.ToString
    End Function

#End Region

#Region "Paletten-Ladungsträger - Command.Text Generierung"

    Private Shared Function paletteLadungstraegerSqlInsertCommandFields() As String
        Return String.Format(paletteLadungstraegerSqlInsertCommandTemplate, "")
    End Function

    Private Shared Function paletteLadungstraegerSqlInsertCommandValues() As String
        Return String.Format(paletteLadungstraegerSqlInsertCommandTemplate, "@")
    End Function

    ''' <summary>
    ''' Eighteen columns: five that locate the carrier on the pallet (Mandant, Versandeinheit,
    ''' BelegJahr, Typ, Ladungstraeger) followed by thirteen descriptive values, which are exactly
    ''' the ones the update text sets.
    ''' </summary>
    Private Shared Function paletteLadungstraegerSqlInsertCommandTemplate() As String
        Dim Text As New StringBuilder

        Text.Append(" {0}Mandant")
        Text.Append(", {0}Versandeinheit")
        Text.Append(", {0}BelegJahr")
        Text.Append(", {0}Typ")
        Text.Append(", {0}Ladungstraeger")
        Text.Append(", {0}Anzahl")
        Text.Append(", {0}AnzahlFaktor")
        Text.Append(", {0}Berechnungsart")
        Text.Append(", {0}Bezeichnung")
        Text.Append(", {0}Matchcode")
        Text.Append(", {0}Laenge")
        Text.Append(", {0}Breite")
        Text.Append(", {0}Hoehe")
        Text.Append(", {0}WandHoehe")
        Text.Append(", {0}Gewicht")
        Text.Append(", {0}Lademeter")
        Text.Append(", {0}GewichtsFaktor")

        Text.Append(", {0}Artikelnummer")

        Return Text.ToString
    End Function

    ''' <summary>
    ''' Thirteen assignments matching the non-locating template columns; no WHERE is included, so
    ''' the caller must add one.
    ''' </summary>
    Private Shared Function paletteLadungstraegerSqlUpdateCommandText() As String
        Dim Text As New StringBuilder

        Text.Append(" Anzahl = @Anzahl")
        Text.Append(", AnzahlFaktor = @AnzahlFaktor")
        Text.Append(", Berechnungsart = @Berechnungsart")
        Text.Append(", Bezeichnung = @Bezeichnung")
        Text.Append(", Matchcode = @Matchcode")
        Text.Append(", Laenge = @Laenge")
        Text.Append(", Breite = @Breite")
        Text.Append(", Hoehe = @Hoehe")
        Text.Append(", WandHoehe = @WandHoehe")
        Text.Append(", Gewicht = @Gewicht")
        Text.Append(", Lademeter = @Lademeter")
        Text.Append(", GewichtsFaktor = @GewichtsFaktor")

        Text.Append(", Artikelnummer = @Artikelnummer")

        Return Text.ToString
    End Function

#End Region
#Region "Paletten - Command.Text Generierung"

    ''' <summary>
    ''' Serial-number counterpart of the charge print fill: base parameters first, then print-job
    ''' id, sub id, connection id and the serial number in three barcode shapes, matching the extra
    ''' columns of palettePositionSerienNrPrintSqlInsertCommandTemplate.
    ''' </summary>
    Private Shared Sub palettePositionSerienNrPrintFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal SerienNr As SeriennummernEintrag, ByVal druckJobId As Int32, ByVal druckJobIdSubID As Integer, ByVal command As IGenericCommand)
        palettePositionSerienNrFillCommand(man, palettePos, SerienNr, command)
        command.AppendInParameter("DruckJobId", GetType(Int32), druckJobId)
        command.AppendInParameter("ID", GetType(Int32), druckJobIdSubID)
        command.AppendInParameter("ConnID", GetType(Int32), man.MultiUserServiceMain.ConnectionId)
        command.AppendInParameter("SeriennummerBarcode", GetType(String), My.Resources.AIElementSeriennummer + SerienNr.Seriennummer)
        command.AppendInParameter("SeriennummerBarcodeFormatiert", GetType(String), String.Format("({0}){1}", My.Resources.AIElementSeriennummer, SerienNr.Seriennummer))
        command.AppendInParameter("SeriennummerBarcodeFNC1", GetType(String), My.Resources.AIElementSeriennummer + SerienNr.Seriennummer + Chr(My.Resources.AIElementFNC1CharacterASCII))
    End Sub

#End Region

#Region "Palettenpositionen Seriennummern - Command-Parameter für SQL-Commands"

    ''' <summary>
    ''' Menge is bound as the constant 1, because the serial-number entry passed in carries no
    ''' quantity of its own.
    ''' </summary>
    Private Shared Sub palettePositionSerienNrFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal SerienNr As SeriennummernEintrag, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("Seriennummer", GetType(String), SerienNr.Seriennummer)
        command.AppendInParameter("Menge", GetType(Decimal), 1)
    End Sub

#Region "Inventur"

    ''' <summary>
    ''' Same binding without Menge, because the inventory template has no Menge column.
    ''' </summary>
    Private Shared Sub palettePositionSerienNrInventurFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal SerienNr As SeriennummernEintrag, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("Seriennummer", GetType(String), SerienNr.Seriennummer)
    End Sub

#End Region

#End Region

#Region "Palettenpositionen Colli - Command-Parameter für SQL-Commands"

    ''' <summary>
    ''' Binds all seven parameters the colli template names, so the same parameter set covers its
    ''' insert and its two-column update.
    ''' </summary>
    Private Shared Sub palettePositionColliFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal colli As Colli, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("ColliID", GetType(Int32), colli.ColliId)
        command.AppendInParameter("GRAI", GetType(String), colli.GRAI)
        command.AppendInParameter("Menge", GetType(Decimal), colli.Menge)
    End Sub

#End Region

#Region "Palettenpositionen Colli & Charge - Command-Parameter für SQL-Commands"

    ''' <summary>
    ''' Charge and quantity come from the charge object; the colli contributes only its ColliId.
    ''' </summary>
    Private Shared Sub palettePositionColliChargeFillCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal colli As Colli, ByVal charge As Charge, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Int64), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("ColliID", GetType(Int32), colli.ColliId)
        command.AppendInParameter("Charge", GetType(String), charge.Charge)
        command.AppendInParameter("Menge", GetType(Decimal), charge.Menge)
    End Sub

#End Region

#End Region

#Region "Public"

#Region "Paletten-Positionen - Select"

    ''' <summary>
    ''' Returns the feedback rows of one pallet position, limited to one document id (faBelID) and
    ''' one feedback type (rmTyp); the pallet position row links to the feedback rows through
    ''' Mandant and RueckmeldungID.
    ''' </summary>
    Public Shared Function PalettePositionRueckmeldungenSelectCommand(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal rmTyp As Int16, ByVal faBelID As Int32) As IGenericCommand
        'Command.Text
        Dim sql As New StringBuilder
        Dim ptRueck As New StringBuilder

        'Bedingung
        ptRueck.Append("abaPpsPalettenPos.Mandant = @Mandant AND abaPpsPalettenPos.Versandeinheit = @Versandeinheit AND abaPpsPalettenPos.BelegJahr = @BelegJahr")
        ptRueck.Append(" AND abaPpsPalettenPos.StId = @StId")
        ptRueck.Append(" AND ELBELORPpsRueckmeldungen.BelID = @BelID")
        ptRueck.Append(" AND ELBELORPpsRueckmeldungen.Typ = @Typ")

        'Rückmeldemengen
        sql.Append("SELECT ELBELORPpsRueckmeldungen.*")
        ' ReadUncommitted on both tables lets the query read without waiting on locks, at the cost
        ' of possibly seeing rows from transactions not yet committed.
        sql.Append(" FROM abaPpsPalettenPos WITH (ReadUncommitted)")
        sql.Append(" INNER JOIN ELBELORPpsRueckmeldungen WITH (ReadUncommitted)")
        sql.Append(" ON ELBELORPpsRueckmeldungen.Mandant = abaPpsPalettenPos.Mandant AND ELBELORPpsRueckmeldungen.RueckmeldungID = abaPpsPalettenPos.RueckmeldungID")
        sql.AppendFormat(" WHERE {0}", ptRueck.ToString)
        ' Ordering by RueckmeldungID gives callers the feedback rows in a fixed sequence.
        sql.Append(" ORDER BY ELBELORPpsRueckmeldungen.RueckmeldungID")

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)

        'Parameter
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Int64), palPos.Versandeinheit)
        cmd.AppendInParameter("Belegjahr", GetType(Int16), palPos.Belegjahr)
        cmd.AppendInParameter("StId", GetType(Int32), palPos.StID)
        cmd.AppendInParameter("BelID", GetType(Int32), faBelID)
        cmd.AppendInParameter("Typ", GetType(Int16), rmTyp)

        Return cmd
    End Function

#End Region

#Region "Beleg-Ladungsträger - Command"

    ''' <summary>
    ''' Removes every load-carrier row of the document in one statement, whatever its Verursacher,
    ''' Typ or Ladungstraeger. The table follows Erfassungsart exactly as in the save command, so
    ''' rows are found again only if that value has not changed since saving.
    ''' </summary>
    Public Shared Function BelegLadungstraegerContainerDeleteCommand(ByVal man As Mandant, ByVal beleg As Beleg) As IGenericCommand
        'Command.Text
        Dim sql As New StringBuilder
        Dim bediener As String
        Dim tabelle As String
        If beleg.Erfassungsart = EnumBelegErfassungsart.Eingang Then
            tabelle = TABLE_LADUNGSTRAEGER_EK
        Else
            tabelle = TABLE_LADUNGSTRAEGER_VK
        End If

        bediener = "Mandant = @Mandant AND BelId = @BelId"
        ' The table name is inserted by AppendFormat because identifiers cannot be bound as
        ' parameters; here it can only be one of the two constants.
        sql.AppendFormat("DELETE FROM {0} WHERE {1}", tabelle, bediener)

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)

        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        ' The document's Handle is what is stored and matched as BelId.
        cmd.AppendInParameter("BelId", GetType(Int32), beleg.Handle)

        Return cmd
    End Function

    ''' <summary>
    ''' Upsert in a single batch: if no row matches the key, the full row is inserted, otherwise
    ''' only the non-key columns are updated under the same WHERE. Example: saving one carrier twice
    ''' with a changed Anzahl inserts it the first time and updates Anzahl, AnzahlFaktor and
    ''' Berechnungsart the second.
    ''' </summary>
    Public Shared Function BelegLadungstraegerContainerSaveCommand(ByVal man As Mandant, ByVal beleg As Beleg, ByVal lt As Ladungstraeger) As IGenericCommand
        'Command.Text
        Dim sql As New StringBuilder
        Dim bediener As String
        Dim tabelle As String
        If beleg.Erfassungsart = EnumBelegErfassungsart.Eingang Then
            tabelle = TABLE_LADUNGSTRAEGER_EK
        Else
            tabelle = TABLE_LADUNGSTRAEGER_VK
        End If
        'Bediener
        bediener = "Mandant = @Mandant AND BelId = @BelId AND Verursacher = @Verursacher AND Typ = @Typ AND Ladungstraeger = @Ladungstraeger"
        ' INSERT OR UPDATE
        sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", tabelle, bediener)
        sql.Append(" BEGIN ")
        sql.AppendFormat(" INSERT INTO {0} ( ", tabelle)
        sql.Append(BelegLadungstraegerContainerSqlInsertCommandFields)
        sql.Append(") VALUES (")
        sql.Append(BelegLadungstraegerContainerSqlInsertCommandValues)
        sql.Append(")")
        sql.Append(" END ")
        sql.Append(" ELSE ")
        sql.Append(" BEGIN ")
        sql.AppendFormat(" UPDATE {0} SET ", tabelle)
        sql.Append(BelegLadungstraegerContainerSqlUpdateCommandText)
        sql.AppendFormat(" WHERE {0}", bediener)
        sql.Append(" END ")

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)

        'Parameter
        BelegLadungstraegerContainerFillCommand(man, beleg, lt, cmd)

        Return cmd
    End Function
#End Region

#Region "MDE-Belege Ladungsträger - Command"

    ''' <summary>
    ''' Deletes all carrier rows of one MDE document for the given machine and session; maschinenNr
    ''' is bound as MachineID.
    ''' </summary>
    Public Shared Function MdeBelegLadungstraegerContainerDeleteCommand(ByVal man As Mandant, ByVal mdeBelId As Int64, ByVal sessionId As Int32, ByVal maschinenNr As String) As IGenericCommand
        'Command.Text
        Dim sql As New StringBuilder
        Dim bediener As String
        bediener = "Mandant = @Mandant AND MachineID = @MachineID AND SessionID = @SessionID AND MdeBelID = @MdeBelID"

        sql.AppendFormat("DELETE FROM {0} WHERE {1}", TABLE_LADUNGSTRAEGER_MDE, bediener)

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)

        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("MachineID", GetType(String), maschinenNr)
        cmd.AppendInParameter("SessionID", GetType(Int32), sessionId)
        cmd.AppendInParameter("MdeBelID", GetType(Int64), mdeBelId)

        Return cmd
    End Function

    ''' <summary>
    ''' Same upsert pattern for MDE documents, keyed on machine, session, MDE document, carrier and
    ''' Verursacher; an existing row only gets its Anzahl rewritten.
    ''' </summary>
    Public Shared Function MdeBelegLadungstraegerContainerSaveCommand(ByVal man As Mandant, ByVal mdeBelId As Int64, ByVal sessionId As Int32, ByVal maschinenNr As String, ByVal lt As Ladungstraeger) As IGenericCommand
        'Command.Text
        Dim sql As New StringBuilder
        Dim bediener As String

        bediener = "Mandant = @Mandant AND MachineID = @MachineID AND SessionID = @SessionID AND MdeBelID = @MdeBelID AND Ladungstraeger = @Ladungstraeger AND Verursacher = @Verursacher"

        '-- INSERT OR UPDATE
        sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_LADUNGSTRAEGER_MDE, bediener)
        sql.Append(" BEGIN ")
        sql.AppendFormat(" INSERT INTO {0} ( ", TABLE_LADUNGSTRAEGER_MDE)
        sql.Append(MdeBelegLadungstraegerContainerSqlInsertCommandFields)
        sql.Append(") VALUES (")
        sql.Append(MdeBelegLadungstraegerContainerSqlInsertCommandValues)
        sql.Append(")")
        sql.Append(" END ")
        sql.Append(" ELSE ")
        sql.Append(" BEGIN ")
        sql.AppendFormat(" UPDATE {0} SET ", TABLE_LADUNGSTRAEGER_MDE)
        sql.Append(MdeBelegLadungstraegerContainerSqlUpdateCommandText)
        sql.AppendFormat(" WHERE {0}", bediener)
        sql.Append(" END ")

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)

        '-- Parameter
        MdeBelegLadungstraegerContainerFillCommand(man, mdeBelId, sessionId, maschinenNr, lt, cmd)

        Return cmd
    End Function

#End Region

#End Region

End Class
