' Helpers for MDE processing, most of them Shared: each builds a SQL filter or statement, runs it
' on the mandant's MainDevice connection and turns a row, a row-existence test or a column value
' into the result. Mandant property 40029 is read separately by CheckDruckprozesse,
' CheckDruckprozess and DruckprozessOL. Values 4 and 0 switch all three to the print-process
' tables whose names end in 2 and are keyed by TAN, so the numbers they pass between them are only
' meaningful within one mode. ReadMdeFileInTable, MdeProtokollAddRecord, PpsBelegSetPackstueck,
' the Transporteinheit methods and TryCommitTrans write data, using a database transaction or
' multi-user semaphores. Shared state is held in the instance caches _addIns and
' _mdeBelegePosReferenz, in the Static locals of HatPalettenLizenz and in objects stored in the
' property bags of positions and bookings.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.Settings.OfficeLine
Imports SF = Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.Sage100.Integration.Data


''' <summary>
''' Shared helpers sit next to a few instance members. Only the instance members use the two
''' dictionaries of this class, so a caller that wants the add-in cache or the position-reference
''' cache to take effect must reuse one instance. ComVisible(False) keeps the type out of COM type
''' libraries even when the assembly is COM-visible.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class MdeBasicFunctions
    ''' <summary>
    ''' Default filler returned by MDE_FUELLZEICHEN_TEXT whenever mandant property 250200421 is
    ''' anything other than 1.
    ''' </summary>
    Private Const _mde_FUELLZEICHEN_SPACE As String = " "

    ''' <summary>
    ''' Cache of add-in library names already found in the local machine configuration. Only
    ''' positive results are stored, so an add-in that was missing is looked up again on every call
    ''' and is found as soon as it is registered. The dictionary is created on first use in
    ''' AddInExist.
    ''' </summary>
    Private _addIns As Dictionary(Of String, String)

#Region "Const Replace Strings"
    '' neue Platzhalter ohne VB-Notation-Vorzeichen
    Private Const _replace_VERSANDEINHEIT_EINZAHL_LANG As String = "$PaletteLang$"
    ''' <summary>
    ''' These tokens, together with the singular long token above, are the placeholders that
    ''' MdeReplaceBezVersandeinheit replaces with resource defaults when the optional replacement
    ''' component returns nothing. None of the four tokens is a substring of another, so the order
    ''' of replacement does not matter.
    ''' </summary>
    Private Const _replace_VERSANDEINHEIT_MEHRZAHL_LANG As String = "$PalettenLang$"
    Private Const _replace_VERSANDEINHEIT_EINZAHL_KURZ As String = "$PaletteKurz$"
    Private Const _replace_VERSANDEINHEIT_MEHRZAHL_KURZ As String = "$PalettenKurz$"

    '' neue Platzhalter ohne VB-Notation-Vorzeichen
    Private Const _replace_MISCHPALETTE_EINZAHL As String = "$Mischpalette$"
    ''' <summary>
    ''' In MdeReplaceBezVersandeinheit the singular token receives DefaultMischPaletteKurz and the
    ''' plural token receives DefaultMischPaletteLang.
    ''' </summary>
    Private Const _replace_MISCHPALETTE_MEHRZAHL As String = "$Mischpaletten$"
#End Region

    ''' <summary>
    ''' Derives an ID from the local clock formatted as yyMMddHHmmssfff. Six two-digit parts plus
    ''' three millisecond digits give at most 15 digits, which is below 10^15 and fits easily in a
    ''' Long. Two calls within the same millisecond return the same value, and a clock set back
    ''' produces smaller values.
    ''' </summary>
    Public Shared Function getNextMdeBelId() As Long
        Dim res As Long
        ' Long.Parse runs on the formatted digits. The format contains only digits and the custom
        ' specifiers ignore culture separators, so the parse cannot meet a separator character.
        res = Long.Parse(DateTime.Now.ToString("yyMMddHHmmssfff"))
        Return res
    End Function

    ''' <summary>
    ''' Checks whether an add-in is registered, using the library name with the version suffix. The
    ''' suffix test looks only at the last two characters of the name. If they differ from
    ''' CommonConstants.LibraryVersion, the whole constant is appended before the key
    ''' Abf\Add-Ins\&lt;library&gt; is queried for its Library value. Any non-empty value counts as
    ''' installed and is cached for the lifetime of this instance.
    ''' </summary>
    Public Function AddInExist(ByVal man As Mandant, ByVal library As String) As Boolean
        If Right(library, 2) <> CommonConstants.LibraryVersion Then
            library += CommonConstants.LibraryVersion
        End If
        If (_addIns Is Nothing) Then
            _addIns = New Dictionary(Of String, String)
        End If
        ' A failed lookup returns False before reaching Add, so negative answers never enter the
        ' cache.
        If (Not _addIns.ContainsKey(library)) Then
            Dim addInkey As String = String.Format("Abf\Add-Ins\{0}", library)
            Dim val As String = ConfigurationService.ConfigurationAccess.LocalMachineConfig.QueryValueString(addInkey, "Library", [String].Empty)
            If ([String].IsNullOrEmpty(val)) Then
                Return False
            End If
            _addIns.Add(library, library)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Validates every print process assigned to MDE document types. Each row of
    ''' abaMdeBelegartenDruckprozesse is joined to its document type and, depending on mandant
    ''' property 40029, to the extended or the standard print-document table. Missing print
    ''' documents and processes that fail CheckDruckprozess each add error 25020 to errors. The
    ''' return value is True only when errors is empty afterwards, so entries the caller added
    ''' before the call also make it False.
    ''' </summary>
    Public Shared Function CheckDruckprozesse(ByVal man As Mandant, ByVal autoverarbeiten As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
        Dim b As Boolean = False

        Dim sb As New System.Text.StringBuilder
        ' Print mode from mandant property 40029. Values 4 and 0 select the TAN-keyed tables
        ' ending in 2, and every other value selects the standard tables. The same test is
        ' repeated in CheckDruckprozess and DruckprozessOL.
        Dim mdeDruckmodus As Short = ConversionHelper.ToInt16(man.PropertyManager.GetValue(40029))

        sb.Append("SELECT DISTINCT abaMdeBelegartenDruckprozesse.Druckprozess")
        sb.Append(", abaMdeBelegartenDruckprozesse.Kennzeichen")
        ' In modes 4 and 0 Typ is the constant 1, so no row is reported as missing at this step
        ' and existence is left entirely to CheckDruckprozess. In the other modes Typ comes from
        ' the LEFT JOIN, and the ISNULL default of -1 marks a process that has no print-document
        ' row.
        If mdeDruckmodus = 4 Or mdeDruckmodus = 0 Then
            sb.Append(", 1 AS Typ")
        Else
            sb.Append(", ISNULL(dpdb.Typ, -1) AS Typ")
        End If
        sb.Append(", abaMdeBelegarten.Bezeichnung")
        sb.Append(" FROM abaMdeBelegartenDruckprozesse WITH (ReadUnCommitted)")
        sb.Append("  INNER JOIN abaMdeBelegarten WITH (ReadUnCommitted)")
        sb.Append("   ON abaMdeBelegarten.Kennzeichen = abaMdeBelegartenDruckprozesse.Kennzeichen")
        If mdeDruckmodus = 4 Or mdeDruckmodus = 0 Then
            sb.Append("  LEFT JOIN ELBELORDruckprozesseDruckbelege2 dpdb WITH (ReadUnCommitted)")
            sb.Append("   ON dpdb.DruckprozessTAN = abaMdeBelegartenDruckprozesse.Druckprozess")
        Else
            sb.Append("  LEFT JOIN ELBELORDruckprozesseDruckbelege dpdb WITH (ReadUnCommitted)")
            sb.Append("   ON dpdb.Druckprozess = abaMdeBelegartenDruckprozesse.Druckprozess")
        End If
        ' With autoverarbeiten only document types whose IstAutoVerarbeiten is -1 are checked.
        ' These tables store true as -1, and ISNULL turns a missing flag into 0, which is not
        ' selected.
        If autoverarbeiten Then
            sb.Append("  WHERE ISNULL(abaMdeBelegarten.IstAutoVerarbeiten, 0) = -1")
        End If

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString())
        Try
            Using reader As IGenericReader = cmd.ExecuteReader()
                While (reader.Read())
                    ' b records that at least one assignment row was read. It controls the
                    ' fallback check after the loop.
                    b = True

                    ' A negative Typ can only come from the ISNULL default in standard mode,
                    ' meaning that ELBELORDruckprozesseDruckbelege has no row for this
                    ' Druckprozess.
                    If ConversionHelper.ToInt16(reader.GetValue("Typ")) < 0 Then
                        errors.AppendError(25020, String.Format(My.Resources.Resources.ErrDruckprozessNotExists, reader.GetInt32("Druckprozess"), reader.GetString("Bezeichnung"), reader.GetString("Kennzeichen")))
                    Else
                        ' The Typ value is passed on so that standard mode can match Typ and
                        ' Druckprozess together. With autoverarbeiten the process must also offer
                        ' Druckmodus 2 or 3, otherwise the auto-processing error is added.
                        If Not CheckDruckprozess(man, reader.GetInt32("Druckprozess"), ConversionHelper.ToInt16(reader.GetValue("Typ")), autoverarbeiten) Then
                            errors.AppendError(25020, String.Format(My.Resources.Resources.ErrDruckprozessNotForAutoverarbeiten, reader.GetInt32("Druckprozess"), reader.GetString("Bezeichnung"), reader.GetString("Kennzeichen")))
                        End If
                    End If
                End While
            End Using

            ' When no assignment was read at all, this counts as an error only if an active
            ' document type with an EK or VK flag exists. A setup without such types therefore
            ' passes, and the fallback runs whether or not autoverarbeiten was set.
            If Not b Then
                sb = New Text.StringBuilder
                sb.Append("(ISNULL(IstEKBeleg, 0) = -1 OR ISNULL(IstVKBeleg, 0) = -1) AND ISNULL(Aktiv, 0) = -1")
                If man.MainDevice.GenericConnection.Lookup.RowExists("Kennzeichen", "abaMdeBelegarten WITH (ReadUnCommitted)", sb.ToString()) Then
                    errors.AppendError(25020, My.Resources.Resources.ErrDruckprozessNotForAutoverarbeitenAll)
                End If
            End If

        Catch ex As Exception
            Throw
        End Try

        ' errors is the caller's object, so this count also includes entries added by the caller
        ' before the call.
        Return errors.Count <= 0

    End Function

    ''' <summary>
    ''' Answers whether a print process exists in the table set selected by mandant property 40029.
    ''' drucktyp is used only in standard mode. With autoverarbeiten the matching row must also have
    ''' Druckmodus 2 or 3, so a process that exists only with other modes returns False.
    ''' </summary>
    Public Shared Function CheckDruckprozess(ByVal man As Mandant, ByVal druckprozess As Integer, ByVal drucktyp As Short, ByVal autoverarbeiten As Boolean) As Boolean
        Dim sb As New System.Text.StringBuilder
        Dim mdeDruckmodus As Short = ConversionHelper.ToInt16(man.PropertyManager.GetValue(40029))

        ' druckprozess is formatted into the filter as a number. In modes 4 and 0 it is compared
        ' with DruckprozessTAN, in the other modes with Druckprozess.
        If mdeDruckmodus = 4 Or mdeDruckmodus = 0 Then
            sb.AppendFormat("DruckprozessTAN = {0}", druckprozess)
            If autoverarbeiten Then
                sb.Append(" AND Druckmodus IN (2, 3)")
            End If
            Return man.MainDevice.GenericConnection.Lookup.RowExists("DruckprozessTAN", "ELBELORDruckprozesseDruckbelege2 WITH (ReadUnCommitted)", sb.ToString())
        Else
            sb.AppendFormat("Typ = {0}", drucktyp)
            sb.AppendFormat(" AND Druckprozess = {0}", druckprozess)
            If autoverarbeiten Then
                sb.Append(" AND Druckmodus IN (2, 3)")
            End If
            ' In the standard mode both print type and number must match, because
            ' ELBELORDruckprozesseDruckbelege is keyed on Typ and Druckprozess together. In modes 4
            ' and 0 the TAN alone identifies the print process.
            Return man.MainDevice.GenericConnection.Lookup.RowExists("Druckprozess", "ELBELORDruckprozesseDruckbelege WITH (ReadUnCommitted)", sb.ToString())
        End If
    End Function

    ''' <summary>
    ''' Finds the print process assigned to an MDE document code. '*' acts as a wildcard for form
    ''' variant and OL document code, and 0 acts as a wildcard for the OL document type. An empty or
    ''' Nothing variant becomes '*' and then matches only wildcard rows. The result is the first
    ''' Druckprozess, or 0 when no row matches.
    ''' </summary>
    Public Shared Function DruckprozessOL(ByVal man As Mandant, ByVal mdeBelegkennzeichen As String, ByVal belegkennzeichenOL As String, ByVal typBelegkennzeichenOL As Short, ByVal formularvariante As String) As Integer
        If String.IsNullOrEmpty(formularvariante) Then
            formularvariante = "*"
        End If

        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT TOP 1 abaMdeBelegartenDruckprozesse.Druckprozess")
        sb.Append(" FROM abaMdeBelegartenDruckprozesse WITH (ReadUnCommitted)")
        sb.Append(" WHERE Kennzeichen = @Kennzeichen")
        sb.Append(" AND (Formularvariante = @Formularvariante OR Formularvariante = '*')")
        sb.Append(" AND (BelegkennzeichenOL = @BelegkennzeichenOL OR BelegkennzeichenOL = '*')")
        sb.Append(" AND (TypBelegkennzeichenOL = @TypBelegkennzeichenOL OR TypBelegkennzeichenOL = 0)")
        ' In SQL Server's usual collations '*' sorts before letters and digits. The descending
        ' order therefore puts a row with the exact variant ahead of the wildcard row. Rows with
        ' the same variant are not ordered further.
        sb.Append(" ORDER BY abaMdeBelegartenDruckprozesse.Formularvariante DESC")

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString())
        ' The values are passed as parameters, so quotes inside the codes need no escaping here,
        ' unlike the string-built filters elsewhere in this class.
        cmd.AppendInParameter("Kennzeichen", GetType(String), mdeBelegkennzeichen)
        cmd.AppendInParameter("BelegkennzeichenOL", GetType(String), belegkennzeichenOL)
        cmd.AppendInParameter("TypBelegkennzeichenOL", GetType(Short), typBelegkennzeichenOL)
        cmd.AppendInParameter("Formularvariante", GetType(String), formularvariante)

        Try
            Using reader As IGenericReader = cmd.ExecuteReader()
                While (reader.Read())
                    Return reader.GetInt32("Druckprozess")
                End While
            End Using

        Catch ex As Exception
            Throw
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Dispatches on mandant property 40029. Modes 4 and 0 return a TAN from the extended tables,
    ''' and every other value returns a Druckprozess number from the standard tables. A caller has
    ''' to use the result under the same mode it was read in, because the two kinds of number come
    ''' from different tables.
    ''' </summary>
    Public Shared Function DruckprozessOL(ByVal man As Mandant, ByVal belegkennzeichen As String, ByVal formularvariante As String, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, ByVal autoverarbeiten As Boolean) As Integer
        Dim mdeDruckmodus As Short = ConversionHelper.ToInt16(man.PropertyManager.GetValue(40029))
        If mdeDruckmodus = 4 Or mdeDruckmodus = 0 Then
            Return DruckprozessDrucksteuerungErweitert(man, belegkennzeichen, formularvariante, erfassungsart, autoverarbeiten)
        Else
            Return DruckprozessDrucksteuerungStandard(man, belegkennzeichen, formularvariante, erfassungsart, autoverarbeiten)
        End If
    End Function

    ''' <summary>
    ''' Standard-mode lookup. The process must be linked to the OL document code in
    ''' ELBELORDruckprozesseBelegarten and must have a print-document row with the same Typ and
    ''' Druckprozess. An empty variant becomes '*', and 0 is returned when nothing matches.
    ''' </summary>
    Private Shared Function DruckprozessDrucksteuerungStandard(ByVal man As Mandant, ByVal belegkennzeichen As String, ByVal formularvariante As String, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, ByVal autoverarbeiten As Boolean) As Integer
        If String.IsNullOrEmpty(formularvariante) Then
            formularvariante = "*"
        End If

        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT TOP 1 ELBELORDruckprozesseBelegarten.Druckprozess")
        sb.Append(" FROM ELBELORDruckprozesseBelegarten WITH (ReadUnCommitted)")
        sb.Append("  INNER JOIN ELBELORDruckprozesseDruckbelege WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORDruckprozesseBelegarten.Typ = ELBELORDruckprozesseDruckbelege.Typ")
        sb.Append("   AND ELBELORDruckprozesseBelegarten.Druckprozess = ELBELORDruckprozesseDruckbelege.Druckprozess")
        sb.Append(" WHERE ELBELORDruckprozesseBelegarten.Belegkennzeichen = @Belegkennzeichen")
        sb.Append("  AND (ELBELORDruckprozesseBelegarten.Formularvariante = @Formularvariante OR ELBELORDruckprozesseBelegarten.Formularvariante = '*')")
        ' Einkauf selects Typ 4100. Every other Erfassungsart, including values other than
        ' Verkauf, selects Typ 4000.
        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            sb.Append("  AND ELBELORDruckprozesseBelegarten.Typ = 4100")
        Else
            sb.Append("  AND ELBELORDruckprozesseBelegarten.Typ = 4000")
        End If
        If autoverarbeiten Then
            sb.Append("  AND ELBELORDruckprozesseDruckbelege.Druckmodus IN (2, 3)")
        End If
        ' The order is: exact variant before '*', then lower Druckmodus, then rows flagged
        ' Standard. For example, with autoverarbeiten only Druckmodus 2 and 3 remain, and for the
        ' same variant a process with mode 2 wins over one with mode 3 even if the latter is
        ' marked Standard.
        sb.Append(" ORDER BY ELBELORDruckprozesseBelegarten.Formularvariante DESC, ELBELORDruckprozesseDruckbelege.Druckmodus ASC, ELBELORDruckprozesseBelegarten.Standard DESC")

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString())
        cmd.AppendInParameter("Belegkennzeichen", GetType(String), belegkennzeichen)
        cmd.AppendInParameter("Formularvariante", GetType(String), formularvariante)

        Try
            Using reader As IGenericReader = cmd.ExecuteReader()
                While (reader.Read())
                    Return reader.GetInt32("Druckprozess")
                End While
            End Using

        Catch ex As Exception
            Throw
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Extended-mode lookup over three tables joined on the TAN. Only links marked IstStandard
    ''' qualify, and the process must be global (Mandant 0) or belong to the current mandant. The
    ''' returned TAN is what CheckDruckprozess expects in modes 4 and 0, and 0 means nothing
    ''' matched.
    ''' </summary>
    Private Shared Function DruckprozessDrucksteuerungErweitert(ByVal man As Mandant, ByVal belegkennzeichen As String, ByVal formularvariante As String, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, ByVal autoverarbeiten As Boolean) As Integer
        If String.IsNullOrEmpty(formularvariante) Then
            formularvariante = "*"
        End If

        Dim sb As New System.Text.StringBuilder
        sb.Append("SELECT TOP 1 ELBELORDruckprozesse2.TAN")
        sb.Append(" FROM ELBELORDruckprozesse2 WITH (ReadUnCommitted)")
        sb.Append("  INNER JOIN ELBELORDruckprozesseBelegarten2 WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORDruckprozesseBelegarten2.DruckprozessTAN = ELBELORDruckprozesse2.TAN")
        sb.Append("  INNER JOIN ELBELORDruckprozesseDruckbelege2 WITH (ReadUnCommitted)")
        sb.Append("   ON ELBELORDruckprozesseDruckbelege2.DruckprozessTAN = ELBELORDruckprozesse2.TAN")

        sb.Append(" WHERE (ELBELORDruckprozesseBelegarten2.Belegkennzeichen = @Belegkennzeichen)")
        sb.Append("  AND (ELBELORDruckprozesseBelegarten2.IstStandard <> 0)")
        ' Mandant 0 rows are visible to every mandant. The ORDER BY below decides between a global
        ' row and one specific to the mandant.
        sb.Append("  AND (ELBELORDruckprozesse2.Mandant = 0 OR ELBELORDruckprozesse2.Mandant = @Mandant)")
        sb.Append("  AND (ISNULL(ELBELORDruckprozesse2.Variante, '*') = @Variante OR ISNULL(ELBELORDruckprozesse2.Variante, '*') = '*')")
        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            sb.Append("  AND ELBELORDruckprozesse2.Typ = 4100")
        Else
            sb.Append("  AND ELBELORDruckprozesse2.Typ = 4000")
        End If
        If autoverarbeiten Then
            sb.Append("  AND ELBELORDruckprozesseDruckbelege2.Druckmodus IN (2, 3)")
        End If
        ' Mandant DESC prefers the mandant's own process: for mandant 3, a row with Mandant 3
        ' sorts before a global row with Mandant 0. Variante DESC then puts a named variant before
        ' NULL or '*', and finally the lower Druckmodus wins.
        sb.Append(" ORDER BY ELBELORDruckprozesse2.Mandant DESC, ELBELORDruckprozesse2.Variante DESC, ELBELORDruckprozesseDruckbelege2.Druckmodus ASC")

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString())
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Belegkennzeichen", GetType(String), belegkennzeichen)
        cmd.AppendInParameter("Variante", GetType(String), formularvariante)

        Try
            Using reader As IGenericReader = cmd.ExecuteReader()
                While (reader.Read())
                    Return reader.GetInt32("TAN")
                End While
            End Using

        Catch ex As Exception
            Throw
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Fills printer and report for a pallet label. The number of positions with a positive base
    ''' quantity chooses the resource column pair: the parent pair for none, the single-article pair
    ''' for exactly one, the mixed pair for more. Values come from the user's settings for the MDE
    ''' document type, with a fallback to the user's general settings. For picking types with an
    ''' RFID recipient, two mandant properties may override both values, and one label without
    ''' preview is forced. Without a pallet all ByRef outputs stay as passed in.
    ''' </summary>
    Public Shared Sub InitDruckInformation(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg, ByVal palette As IPalette, ByRef drucker As String, ByRef bericht As String, ByRef anzahlEtiketten As Short, ByRef preview As Boolean)
        If palette Is Nothing Then
            Exit Sub
        End If

        Dim anzahlPosMenge As Short = 0
        Dim oneEntry As IPalettePosition = Nothing

        Dim p As IPalettePosition
        For Each p In palette.Positionen
            ' Positions with zero or negative MengeBasis are not counted, so a pallet whose
            ' positions have all been emptied is treated like an empty pallet.
            If p.MengeBasis > 0 Then
                anzahlPosMenge += 1S
                oneEntry = p
            End If
        Next

        Dim druckFieldBerichtUser As String
        Dim druckFieldDruckerUser As String

        ' Example: quantities 5, 0 and 3 give a count of 2 and select the Misch columns.
        ' Quantities 5 and 0 give 1 and select Sortenrein. No positions, or only zero quantities,
        ' give 0 and select Vater.
        Select Case anzahlPosMenge
            Case Is <= 0 ' Leerpalette
                druckFieldBerichtUser = My.Resources.DruckFieldBerichtVater
                druckFieldDruckerUser = My.Resources.DruckFieldDruckerVater
            Case Is > 1 ' Mischpalette
                druckFieldBerichtUser = My.Resources.DruckFieldBerichtMisch
                druckFieldDruckerUser = My.Resources.DruckFieldDruckerMisch
            Case Else
                druckFieldBerichtUser = My.Resources.DruckFieldBerichtSortenrein
                druckFieldDruckerUser = My.Resources.DruckFieldDruckerSortenrein
        End Select


        ' The selected column names come from resources, so the pallet kind decides which columns
        ' of abaMdeBelegartenUser are read. The row is identified by mandant, MDE document code
        ' and the capturing user.
        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat("Mandant = {0}", man.Id)
        sb.AppendFormat(" AND Kennzeichen = {0}", SF.SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))
        sb.AppendFormat(" AND UserName = {0}", SF.SqlStrings.ToSqlString(mdeBeleg.MdeErfasser))

        Try
            bericht = man.MainDevice.GenericConnection.Lookup.GetString(druckFieldBerichtUser, "abaMdeBelegartenUser WITH (ReadUnCommitted)", sb.ToString)
            drucker = man.MainDevice.GenericConnection.Lookup.GetString(druckFieldDruckerUser, "abaMdeBelegartenUser WITH (ReadUnCommitted)", sb.ToString)
        Catch ex As Exception
            Throw
        End Try

        sb = New System.Text.StringBuilder
        ' The fallback table abaMdeUser is filtered by user name alone.
        sb.AppendFormat("UserName = {0}", SF.SqlStrings.ToSqlString(mdeBeleg.MdeErfasser))

        Try
            ' Report and printer fall back independently. A report from the document-type settings
            ' can therefore pair with a printer from the user's general settings, and the other
            ' way round.
            If String.IsNullOrWhiteSpace(bericht) Then
                bericht = man.MainDevice.GenericConnection.Lookup.GetString(druckFieldBerichtUser, "abaMdeUser WITH (ReadUnCommitted)", sb.ToString)
            End If
            If String.IsNullOrWhiteSpace(drucker) Then
                drucker = man.MainDevice.GenericConnection.Lookup.GetString(druckFieldDruckerUser, "abaMdeUser WITH (ReadUnCommitted)", sb.ToString)
            End If
        Catch ex As Exception
            Throw
        End Try

        ' The RFID overrides apply only to picking document types. Every other type leaves here
        ' with the values resolved from the user settings, and the label count and preview flags
        ' are left unchanged.
        If Not MdeBelegarten.MdeBelegartIstKommissionierung(man, mdeBeleg.MdeBelegKennzeichen) Then Exit Sub

        Dim rfidKunde As Boolean = IstRFIDKunde(man, mdeBeleg)
        If Not rfidKunde Then Exit Sub

        ' Mandant properties 250203948 (report) and 250203947 (printer) hold the overrides for
        ' RFID customers.
        Dim vergleichsBericht As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250203948))

        Dim vergleichsDrucker As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250203947))

        ' An empty property keeps the value resolved from the user settings, so either override
        ' can be configured on its own.
        If Not String.IsNullOrEmpty(vergleichsBericht) Then
            bericht = vergleichsBericht
        End If

        If Not String.IsNullOrEmpty(vergleichsDrucker) Then
            drucker = vergleichsDrucker
        End If

        ' These two outputs are set only on this path. On every earlier exit they keep the values
        ' the caller passed in.
        anzahlEtiketten = 1
        preview = False

    End Sub

    ''' <summary>
    ''' Same first-level lookup as InitDruckInformation, but with the Pps column pair and without a
    ''' fallback to abaMdeUser. A value not set for the document type and user is not looked up
    ''' anywhere else.
    ''' </summary>
    Public Shared Sub InitDruckInformationEtikettPps(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg, ByRef drucker As String, ByRef bericht As String)
        Try
            Dim sb As New System.Text.StringBuilder
            sb.AppendFormat("Mandant = {0}", man.Id)
            sb.AppendFormat(" AND Kennzeichen = {0}", SF.SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))
            sb.AppendFormat(" AND UserName = {0}", SF.SqlStrings.ToSqlString(mdeBeleg.MdeErfasser))

            bericht = man.MainDevice.GenericConnection.Lookup.GetString(My.Resources.DruckFieldBerichtPps, "abaMdeBelegartenUser WITH (ReadUnCommitted)", sb.ToString)
            drucker = man.MainDevice.GenericConnection.Lookup.GetString(My.Resources.DruckFieldDruckerPps, "abaMdeBelegartenUser WITH (ReadUnCommitted)", sb.ToString)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads USER_IstRFIDPalettenEtikett of the recipient account in ELBELORKontokorrent. The
    ''' account is the document's Empfaenger if set, otherwise the Empfaenger of sales process
    ''' VorgangID. If there is neither an Empfaenger nor a positive VorgangID, the filter string
    ''' stays empty and is passed as it is.
    ''' </summary>
    Public Shared Function IstRFIDKunde(man As Mandant, mdeBeleg As MdeBeleg) As Boolean
        Dim sb As New Text.StringBuilder

        If Not String.IsNullOrEmpty(mdeBeleg.Empfaenger) Then
            sb.AppendFormat("Mandant = {0} AND Kto = {1}", man.Id, SqlStrings.ToSqlString(mdeBeleg.Empfaenger))
        Else
            If mdeBeleg.VorgangID > 0 Then
                sb.AppendFormat("Mandant = {0}", man.Id)
                ' The subquery reads KHKVKVorgaenge only, so the fallback always takes the
                ' recipient from a sales process, and TOP 1 keeps it to a single account.
                sb.AppendFormat(" AND Kto = (SELECT TOP 1 Empfaenger FROM KHKVKVorgaenge WHERE Mandant = {0} AND VorId = {1})", man.Id, mdeBeleg.VorgangID)
            End If
        End If

        Try
            Return man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_IstRFIDPalettenEtikett", "ELBELORKontokorrent WITH (ReadUnCommitted)", sb.ToString)
        Catch ex As Exception
            ' An exception counts as an RFID customer. In InitDruckInformation this applies the
            ' RFID report and printer overrides and forces one label without preview.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a pallet label is printed for a sales document. The document's user field is
    ''' compared with three resource texts. A missing document, a missing pallet or any
    ''' Erfassungsart other than Verkauf returns True before the field is read.
    ''' </summary>
    Public Shared Function ValidatePrintBelegPaletten(ByVal man As Mandant, ByVal beleg As Beleg, ByVal palette As IPalette) As Boolean
        If beleg Is Nothing Then Return True
        If beleg.Erfassungsart <> Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then Return True
        If palette Is Nothing Then Return True

        Dim strPEtikettDruckVkWert As String = ConversionHelper.ToString(beleg.UserProperty(My.Resources.UserFieldVkBelegPalEtikettDrucken))

        ' An empty field behaves like the partial-only setting. Partial and mixed pallets always
        ' print; otherwise the first position with a positive base quantity decides by comparing
        ' its trade-unit quantity with the article's conversion factor.
        If strPEtikettDruckVkWert = My.Resources.PalEtikettDruckVkNurAnbruch OrElse
            strPEtikettDruckVkWert = String.Empty Then

            If palette.IstAnbruchPalette Then Return True
            If palette.IstMischpalette Then Return True

            Dim onePP As IPalettePosition = Nothing

            Dim p As IPalettePosition
            ' Only the first position with a positive base quantity is kept. Later positions do
            ' not change the result even if their quantities differ.
            For Each p In palette.Positionen
                If p.MengeBasis > 0 Then
                    If onePP Is Nothing Then
                        onePP = p
                    End If
                End If
            Next

            ' A pallet without any positive position returns False, so an empty pallet gets no
            ' label in this mode.
            If onePP Is Nothing Then Return False

            Dim strWhere As String
            strWhere = String.Format("Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(onePP.Artikelnummer))

            Dim decVpk As Decimal
            ' The factor comes from ELBELORArtikel for the mandant and article. It is read as
            ' Decimal, so fractional factors are compared exactly.
            decVpk = ConversionHelper.ToDecimal(man.MainDevice.GenericConnection.Lookup.GetDecimal("USER_VPVKUmrechnung", "ELBELORArtikel WITH (ReadUnCommitted)", strWhere))

            ' Example: with a factor of 40, a position of 25 trade units is less than 40 and the
            ' label prints. With exactly 40 or more, the comparison fails and the method falls
            ' through to the final False.
            If onePP.MengeHandelseinheiten < decVpk Then
                Return True
            End If

        ElseIf strPEtikettDruckVkWert = My.Resources.PalEtikettDruckVkNie Then
            Return False

        ElseIf strPEtikettDruckVkWert = My.Resources.PalEtikettDruckVkImmer Then
            Return True
        Else
            ' Any field value that matches none of the three resource texts also means no label.
            Return False
        End If

        Return False
    End Function

    ''' <summary>
    ''' Detects an optional component by creating an object from its type string through
    ''' ObjectFactory. Any exception, for example from a missing assembly, returns False. The
    ''' created object is not kept, so each call creates a new one.
    ''' </summary>
    Public Shared Function HatRVB() As Boolean
        Dim progId As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.LadungstraegerContainer"
        Try
            ObjectFactory.Create(progId, Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the pallet licence once per process. The Static locals are shared by all callers, so
    ''' after the first call the cached answer is returned whatever man and silentValidation are
    ''' passed later. If HatRVB is False, the answer stays False for good and the licence is never
    ''' validated.
    ''' </summary>
    Public Shared Function HatPalettenLizenz(ByVal man As Mandant, ByVal silentValidation As Boolean) As Boolean

        Dim appInfo As New ApplicationStateInfo
        ' Static locals keep their values across calls and belong to the method, not to an
        ' instance.
        Static sHatLizenz As Boolean = False
        Static sGeprueft As Boolean

        If sGeprueft Then Return sHatLizenz
        sGeprueft = True

        ' sGeprueft is already True at this point, so an early exit here still fixes the cached
        ' answer at False.
        If (Not HatRVB()) Then Return sHatLizenz

        '' Lizenz gegen "Sperrlagernutzung" validieren
        Try
            ' The licence checked is the MDE Sperrlager application. Licence messages go to a
            ' local ApplicationStateInfo that is not returned, and any exception is recorded as no
            ' licence.
            sHatLizenz = LicenseProvider.ValidateLicense(man, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_SPERRLAGER, Nothing, silentValidation, appInfo)
        Catch exc As Exception
            sHatLizenz = False
        End Try

        Return (sHatLizenz)

    End Function

    ''' <summary>
    ''' A position's pallets live in its GARRITIXProperties bag under a fixed key. Nothing is
    ''' returned when the key is absent. DirectCast throws InvalidCastException if the stored object
    ''' is not a PalettenCollectionBase.
    ''' </summary>
    Public Shared Function PosGetPaletten(ByVal man As Mandant, ByVal pos As BelegPosition) As PalettenCollectionBase
        If (Not pos.GARRITIXProperties.ExistParameter("belnetorPaletten")) Then Return Nothing
        Return DirectCast(pos.GARRITIXProperties.ObjectValues("belnetorPaletten"), PalettenCollectionBase)
    End Function

    ''' <summary>
    ''' Empties the current and the old pallet collections but leaves both entries in the bag.
    ''' PosGetPaletten afterwards returns an empty collection, not Nothing.
    ''' </summary>
    Public Shared Sub PosClearPaletten(ByVal man As Mandant, ByVal pos As BelegPosition)
        If pos.GARRITIXProperties.ExistParameter("belnetorPaletten") Then
            Dim p As PalettenCollectionBase
            p = DirectCast(pos.GARRITIXProperties.ObjectValues("belnetorPaletten"), PalettenCollectionBase)
            p.Clear()
        End If

        ' The old collection is cleared independently, so a position that holds only one of the
        ' two entries is handled too.
        If pos.GARRITIXProperties.ExistParameter("belnetorPalettenOld") Then
            Dim p As PalettenCollectionBase
            p = DirectCast(pos.GARRITIXProperties.ObjectValues("belnetorPalettenOld"), PalettenCollectionBase)
            p.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Lazily creates the pallet object for a storage-place booking and stores it under abaPaletten
    ''' in the booking's property bag. Later calls for the same booking return that same instance.
    ''' man and the booking's Errors object are passed to ObjectFactory for the creation.
    ''' </summary>
    Public Shared Function LagerPlatzBuchungGetPaletten(ByVal man As Mandant, ByVal lagerPlatzBuchung As belnetorLagerplatzBuchung) As Object
        Dim progId As String = "belnetor.OfficeLine.Wawi.RVB.Paletten, belnetor.OfficeLine.Wawi.RVB.Paletten.abaPaletten"
        Dim myPaletten As Object

        ' Once stored, the entry is returned as it is, even if it is Nothing.
        If lagerPlatzBuchung.GarritixProperties.ExistParameter("abaPaletten") Then
            myPaletten = lagerPlatzBuchung.GarritixProperties.ObjectValues("abaPaletten")
        Else
            myPaletten = ObjectFactory.Create(progId, man, lagerPlatzBuchung.Errors)
            lagerPlatzBuchung.GarritixProperties.ObjectValues("abaPaletten") = myPaletten
        End If

        Return myPaletten
    End Function

    ''' <summary>
    ''' Without a batch data provider, a new empty collection is returned. Otherwise the provider's
    ''' result is returned directly, and the empty collection created above is not used on that
    ''' path.
    ''' </summary>
    Public Shared Function FaBelegPositionGetSollChargen(ByVal man As Mandant, ByVal faBelegPosition As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition) As ISollChargenCollectionBase
        Dim myChargen As ISollChargenCollectionBase = New ISollChargenCollectionBase()
        Dim chargenDP = ChargenIntegrationFactory.CreateChargenDataProvider()
        If (chargenDP Is Nothing) Then
            Return myChargen
        End If
        Return chargenDP.GetSollChargen(man, faBelegPosition)
    End Function

    ''' <summary>
    ''' The base path is the Root value from the local machine configuration. A non-empty value of
    ''' property 250200404 in ELBELORMandanten replaces it completely; the two are not combined.
    ''' </summary>
    Public Shared Function MDEPfad(man As Mandant) As String
        Dim _path As String = String.Empty
        _path = ConfigurationService.ConfigurationAccess.LocalMachineConfig.QueryValueString(String.Empty, "Root", [String].Empty)

        ' Lookup.GetValue receives String.Empty as its default, so a missing row leaves tmp empty
        ' and the configuration path stands.
        Dim tmp As String = ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("Wert", "ELBELORMandanten", "Eigenschaft = " & 250200404, String.Empty))
        If (Not Info.IsNullOrEmpty(tmp)) Then
            _path = tmp
        End If

        Return _path
    End Function

    ''' <summary>
    ''' Filler character for MDE text fields: Chr(163) when mandant property 250200421 is 1,
    ''' otherwise a space. ReadMdeFileInTable removes it from type 30 records whenever that property
    ''' is not 0. For a value such as 2 the filler is therefore a space and all spaces are removed.
    ''' </summary>
    Public Shared ReadOnly Property MDE_FUELLZEICHEN_TEXT(ByVal man As Mandant) As String
        Get
            If ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200421)) = 1 Then
                Return Chr(163)
            Else
                Return _mde_FUELLZEICHEN_SPACE
            End If
        End Get
    End Property

    Public ReadOnly Property MDE_FUELLZEICHEN_MATCHCODE() As String
        Get
            Return "."
        End Get
    End Property

    ''' <summary>
    ''' Returns the user's DruckerKom column from abaMdeUser.
    ''' </summary>
    Public Shared Function GetVersandDrucker(ByVal man As Mandant, ByVal mdeUser As String) As String
        ' VB string comparison treats Nothing as equal to String.Empty, so a Nothing user also
        ' returns an empty string without a query.
        If mdeUser = String.Empty Then
            Return String.Empty
        End If

        Dim where As String
        where = String.Format("(UserName = {0})", SF.SqlStrings.ToSqlString(mdeUser))
        Dim strTo As String = "abaMdeUser"

        Return man.MainDevice.GenericConnection.Lookup.GetString("DruckerKom", strTo, where)
    End Function

    ''' <summary>
    ''' Prueft, ob aenderbar(bearbeitbar) EK-Belegart ist
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="belegkennzeichen"> Belegkennzeichen  der aenderbar(bearbeitbar) EK-Belegart</param>
    ''' <returns>Gibt True zurück falls belegkennzeichen eine aenderbar(bearbeitbar) EK-Belegart  ist</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property AbfBelegartEK(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        Get
            ' Nothing also compares equal to String.Empty here. Exit Property returns the default
            ' False, as does a code missing from KHKEKBelegarten.
            If belegkennzeichen = String.Empty Then
                Exit Property
            End If

            Dim strWhere As String
            Dim strTo As String

            strWhere = String.Format("(Kennzeichen = {0})", SF.SqlStrings.ToSqlString(belegkennzeichen))
            strTo = "KHKEKBelegarten"
            Return man.MainDevice.GenericConnection.Lookup.RowExists("Kennzeichen", strTo, strWhere)
        End Get
    End Property

    ''' <summary>
    ''' Same check as AbfBelegartEK, run against KHKVKBelegarten. Unlike the EK property, it is not
    ''' the Default property and must be called by name.
    ''' </summary>
    Public ReadOnly Property AbfBelegartVK(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        Get
            If belegkennzeichen = String.Empty Then
                Exit Property
            End If

            Dim strWhere As String
            Dim strTo As String

            strWhere = String.Format("(Kennzeichen = {0})", SF.SqlStrings.ToSqlString(belegkennzeichen))
            strTo = "KHKVKBelegarten"
            AbfBelegartVK = man.MainDevice.GenericConnection.Lookup.RowExists("Kennzeichen", strTo, strWhere)
        End Get
    End Property

    ''' <summary>
    ''' Checks ELBELORLagerbewegungsarten by its Bewegungsart column instead of Kennzeichen. An
    ''' empty or Nothing code returns False.
    ''' </summary>
    Public ReadOnly Property OLLagerbewegungsart(ByVal man As Mandant, ByVal kennzeichen As String) As Boolean
        Get
            If kennzeichen = String.Empty Then
                Exit Property
            End If

            Dim strWhere As String
            Dim strTo As String

            strWhere = String.Format("(Bewegungsart = {0})", SF.SqlStrings.ToSqlString(kennzeichen))
            strTo = "ELBELORLagerbewegungsarten"
            OLLagerbewegungsart = man.MainDevice.GenericConnection.Lookup.RowExists("Bewegungsart", strTo, strWhere)
        End Get
    End Property

    ''' <summary>
    ''' Belegartbezeichnung
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="belegkennzeichen">Belegkennzeichen</param>
    ''' <returns>Succeess: Belegartbezeichnung</returns>
    ''' <remarks></remarks>
    Public Shared Function AbfBelegartBezeichnung(ByVal man As Mandant, ByVal belegkennzeichen As String) As String
        ' Sales document types are searched first, then purchase types, then stock movement types.
        ' A code present in several tables therefore gets its sales description.
        If belegkennzeichen = String.Empty Then
            Return String.Empty
        End If

        Dim strWhere As String
        Dim strTo As String
        Dim bezeichnung As String

        ' VK-Belege
        strWhere = String.Format("(Kennzeichen = {0})", SF.SqlStrings.ToSqlString(belegkennzeichen))
        strTo = "KHKVKBelegarten"
        ' The default String.Empty is passed to GetString, so a missing row yields an empty string
        ' and the search moves on to the next table.
        bezeichnung = man.MainDevice.GenericConnection.Lookup.GetString("Bezeichnung", strTo, strWhere, String.Empty)
        If Not String.IsNullOrWhiteSpace(bezeichnung) Then
            Return bezeichnung
        End If

        ' EK-Belege
        strTo = "KHKEKBelegarten"
        bezeichnung = man.MainDevice.GenericConnection.Lookup.GetString("Bezeichnung", strTo, strWhere, String.Empty)
        If Not String.IsNullOrWhiteSpace(bezeichnung) Then
            Return bezeichnung
        End If

        ' Lagerbewegungen
        strWhere = String.Format("(Bewegungsart = {0})", SF.SqlStrings.ToSqlString(belegkennzeichen))
        strTo = "ELBELORLagerbewegungsarten"
        ' If no table has a non-blank description, the value from this last lookup is returned.
        ' That is normally empty, but it may be whitespace stored in the row.
        bezeichnung = man.MainDevice.GenericConnection.Lookup.GetString("Bezeichnung", strTo, strWhere, String.Empty)
        If Not String.IsNullOrWhiteSpace(bezeichnung) Then
            Return bezeichnung
        End If

        ' keine Lagerbewegung
        Return bezeichnung
    End Function


    ''' <summary>
    ''' Einkauf always returns False. Every other Erfassungsart reads USER_MdeVersandFreigabe from
    ''' the sales document types.
    ''' </summary>
    Public Shared Function AbfBelegartMitMdeVersandFreigabe(ByVal man As Mandant, ByVal belegKennzeichen As String, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As Boolean
        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then Return False
        Dim strTo As String = "KHKVKBelegarten"
        Return man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_MdeVersandFreigabe", strTo, String.Format("Kennzeichen = {0}", SF.SqlStrings.ToSqlString(belegKennzeichen)))
    End Function


    ''' <summary>
    ''' Mirror of the previous method: Verkauf always returns False, and every other Erfassungsart
    ''' reads USER_abaMdeIstVersandVK from the purchase document types.
    ''' </summary>
    Public Shared Function AbfBelegartMitMdeVersandVk(ByVal man As Mandant, ByVal belegKennzeichen As String, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As Boolean
        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf Then Return False
        Dim strTo As String = "KHKEKBelegarten"
        Return man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_abaMdeIstVersandVK", strTo, String.Format("Kennzeichen = {0}", SF.SqlStrings.ToSqlString(belegKennzeichen)))
    End Function

    ''' <summary>
    ''' gibt den Rückmeldungstyp in Kennzeichen-Format (kurze Code) zur Interger-Definition zurück
    ''' </summary>
    ''' <param name="lTyp">Rückmeldungstyp als Integer-Wert</param>
    ''' <returns>Rückmeldungstyp als Kennzeichen</returns>
    ''' <remarks>stellt eine Umkehoperation zur Function glPPSRueckmeldungsTyp(kennzeichen As String) dar</remarks>
    Public Shared ReadOnly Property PPSRueckmeldungstypKennzeichen(ByVal lTyp As MdeEnum.PPS_RUECK_TYPEN) As String
        Get
            ' The AR type maps to 'MA', not to 'AR'. glPPSRueckmeldungsTyp lists 'MA' among the
            ' codes for AR, so that code can be mapped back. Unknown enum values give '???', which
            ' appears in none of its cases.
            Select Case lTyp
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AP : Return "AP"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR : Return "MA"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_KO : Return "KO"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FF : Return "FF"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_SS : Return "SS"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FM : Return "FM"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM : Return "GF1"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM2 : Return "GF2"
                Case Else : Return "???"
            End Select
        End Get
    End Property


    ''' <summary>
    ''' gibt die Bezeichnung des Rueckmeldungstyps zurück
    ''' </summary>
    ''' <param name="lTyp">Rückmeldungstyp als Integer-Wert</param>
    ''' <returns>Bezeichnung als Text</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property PPSRueckmeldungstypBezeichnung(ByVal lTyp As MdeEnum.PPS_RUECK_TYPEN) As String
        Get
            ' The descriptions are fixed German strings rather than resources. Unknown enum values
            ' give '???'.
            Select Case lTyp
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AP : Return "Arbeitsplatz-Rückmeldung"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR : Return "Material-Rückmeldung"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_KO : Return "Kosten-Rückmeldung"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FF : Return "Fremdfertigungs-Rückmeldung"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_SS : Return "Stillstands-Rückmeldung"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FM : Return "Fertigmeldung"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM : Return "Gesamt-Fertigmeldung ohne Unterbaugruppen"
                Case MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM2 : Return "Gesamt-Fertigmeldung mit Unterbaugruppen"
                Case Else : Return "???"
            End Select
        End Get
    End Property


    ''' <summary>
    ''' überführt Kennzeichen von der Rückmeldungstypen ins Integer-Format
    ''' </summary>
    ''' <param name="kennzeichen">Rückmeldungskennzeichen als Text</param>
    ''' <returns>Rückmeldungskennzeichen als Integer-Wert</returns>
    ''' <remarks>stellt eine Umkehroperation zur Function PPSRueckmeldungstypKennzeichen(kennzeichen As String) dar.
    '''Das Verhalten dieser Funktion ist korrekt so (vgl. MDES-767; größere Rückbaumaßnahmen wären erford.). 
    '''Performancemäßig muss das bewusst in Kauf genommen werden um Kompatibilitätsprobleme für Kunden zu vermeiden. 
    '''Zudem wird das Problem der falligen Buchung des Kennzeichens eliminiert. 
    '''Dieser ist erst nach diesem Fix mit Fertigmelden und Ausbuchen (nicht Summieren) erkennbar.</remarks>
    Public Shared ReadOnly Property glPPSRueckmeldungsTyp(ByVal kennzeichen As String) As MdeEnum.PPS_RUECK_TYPEN
        Get
            ' anhand vom Kennzeichen (alt) den Rückmeldungstyp bestimmen und bei vorhandenem
            ' Eintrag in das neue Fertigungskennzeichen-Feld des Kopfsatzes überführen
            ' (IDs für PPS-Rückmeldungstypen wurden geändert)
            ' Sicherstellung der Kompatibilität mit MDE-Daten aus Version 3.32 und älter

            glPPSRueckmeldungsTyp = CType(0, MdeEnum.PPS_RUECK_TYPEN)

            ' Each case lists the numeric code followed by the letter codes for the same type; for
            ' example, 101 and 'GF1' both give PPS_RUECK_TYP_GFM. Case Else leaves the 0 value
            ' assigned above as the result.
            Select Case kennzeichen
                Case 1, "AP" : Return MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AP
                Case 2, "AR", "MA" : Return MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR
                Case 3, "KO" : Return MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_KO
                Case 4, "FF" : Return MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FF
                Case 5, "SS" : Return MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_SS
                Case 6, "FM" : Return MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_FM
                Case 101, "GF1" : Return MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM
                Case 102, "GF2" : Return MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_GFM2
                Case Else
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Instance wrapper around the integration helper. SetDatumAutomatischeVerarbeitung further
    ''' down is the matching write method.
    ''' </summary>
    Public ReadOnly Property GetDatumAutomatischeVerarbeitung(ByVal man As Mandant, ByVal verursacher As String) As DateTime
        Get
            Return belnetor.OfficeLine.Integration.BasicFunctions.GetDatumAutomatischeVerarbeitung(man, verursacher)
        End Get
    End Property

    ''' <summary>
    ''' Schreibt einen Datensatz in die Protokolltabelle
    ''' </summary>
    ''' <param name="man">Mandantenobjekt</param>
    ''' <param name="jobID">Jobkennung, in dem das Protokoll geführt wird</param>
    ''' <param name="lProtokollTyp">Kennzeichen des Protokollsatzes</param>
    ''' <param name="machineID">MDE-Gerätekennung</param>
    ''' <param name="MdeSessionId">Nummer des MDE-Belegs auf dem MDE-Gerät</param>
    ''' <param name="mdeBelegID">MDE-Belegnummer aus dem Gerät</param>
    ''' <param name="mdeBelegKennzeichen">MDE-Belegkennzeichen aus dem Gerät</param>
    ''' <param name="mdeBelegArt">MDE-Belegart aus dem Gerät</param>
    ''' <param name="zielBelegkennzeichen">ELBELOR-Belegkennzeichen des Zielbelegs; kann nur ausgewertet werden, wenn ein Zielbeleg erstellt wurde</param>
    ''' <param name="zielBelegart">ELBELOR-Belegart des Zielbelegs; kann nur ausgewertet werden, wenn ein Zielbeleg erstellt wurde</param>
    ''' <param name="belegID">ELBELOR-Zielbeleg-Interndummer; kann nur ausgewertet werden, wenn ein Zielbeleg erstellt wurde</param>
    ''' <param name="belegnummer">ELBELOR-Zielbeleg-Belegnummer; kann nur ausgewertet werden, wenn ein Zielbeleg erstellt wurde</param>
    ''' <param name="belegdatum">ELBELOR-Zielbeleg-Belegdatum; kann nur ausgewertet werden, wenn ein Zielbeleg erstellt wurde</param>
    ''' <param name="belegjahr">ELBELOR-Zielbeleg-Belegjahr; kann nur ausgewertet werden, wenn ein Zielbeleg erstellt wurde</param>
    ''' <param name="empfaenger">ELBELOR-Zielbeleg-Empfaenger; kann nur ausgewertet werden, wenn ein Zielbeleg erstellt wurde</param>
    ''' <param name="matchcode">ELBELOR-Zielbeleg-Matchcode; kann nur ausgewertet werden, wenn ein Zielbeleg erstellt wurde</param>
    ''' <param name="anzahl1">Liefer- ,Rückliefermenge oder Anzahl der erfassten Geräte- bzw Seriennummern</param>
    ''' <param name="anzahl2">Anzahl der erfassten Chargen bzw Geräte- bzw Seriennummern</param>
    ''' <param name="betrag">Betrag1</param>
    ''' <param name="betrag2">Betrag2</param>
    ''' <param name="wkz">Währungskürzel des Zielbelegs</param>
    ''' <param name="fehlerText">Fehlertext</param>
    ''' <returns>Gibt True bei Erfolg zurück, ansonsten False</returns>
    ''' <remarks></remarks>
    Public Shared Function MdeProtokollAddRecord(ByVal man As Mandant, ByRef jobID As Integer, ByVal lProtokollTyp As MdeEnum.MDE_PROTOKOLL_TYPEN, ByVal machineID As String, ByVal MdeSessionId As Integer, ByVal mdeBelegID As Long, ByVal mdeBelegKennzeichen As String, ByVal mdeBelegArt As String, ByVal zielBelegkennzeichen As String, ByVal zielBelegart As String, _
                                                       Optional ByVal belegID As Integer = 0, _
                                                       Optional ByVal belegnummer As String = "", _
                                                       Optional ByVal belegdatum As DateTime = Nothing, _
                                                       Optional ByVal belegjahr As Short = 0, _
                                                       Optional ByVal empfaenger As String = "", _
                                                       Optional ByVal matchcode As String = "", _
                                                       Optional ByVal anzahl1 As Integer = 0, _
                                                       Optional ByVal anzahl2 As Integer = 0, _
                                                       Optional ByVal betrag As Decimal = 0, _
                                                       Optional ByVal betrag2 As Decimal = 0, _
                                                       Optional ByVal wkz As String = "", _
                                                       Optional ByVal fehlerText As String = "" _
                                                       ) As Boolean

        Dim iProtokollID As Integer
        Dim sNext As String
        Dim lNext As String
        Dim sWhere As String
        Dim rs As IGenericRecordset = Nothing
        Dim sem As Renlarex.Core.MultiUser.Semaphore = Nothing
        Dim useSeparateConnection As Boolean = False

        Try
            ' jobID is ByRef. A value of 0 or less is replaced by a newly drawn number for
            ' abaMdeProtokoll, and the caller receives it, so that later records of the same job
            ' share that jobID.
            If jobID <= 0 Then
                jobID = BasicFunctions.GetBelnetorTan(man, "abaMdeProtokoll", 1)
            End If

            Dim tableName As String

            tableName = "abaMdeProtokoll"

            ' Retries until a semaphore on (abaMdeProtokoll, jobID) is granted. The 100 ms sleep
            ' also follows the successful attempt, so each record takes at least 100 ms. The lock
            ' mode is passed as the raw value 2.
            Do
                sem = man.MultiUserServiceMain.AquireSemaphore(tableName, jobID, CType(2, Renlarex.Core.MultiUser.SemaphoreLockMode))
                Threading.Thread.Sleep(100)
            Loop While sem.Failed

            ' The semaphore makes reading the maximum ID and writing the next record one step per
            ' job, so two writers of the same job do not both compute the same ID.
            lNext = "SELECT max(ID) AS ID FROM abaMdeProtokoll WITH (ReadUncommitted)"
            lNext &= " WHERE (Mandant=" & man.Id & ")"
            lNext &= " AND (JobID=" & jobID & ")"

            rs = man.MainDevice.GenericConnection.OpenRecordset(lNext, True)

            If Not (rs.BOF Or rs.EOF) Then
                iProtokollID = ConversionHelper.ToInt32(rs("ID"))
            End If

            rs.Close()
            rs.Dispose()

            ' Example: records 1 to 4 exist for the job, the maximum read is 4 and the new record
            ' gets ID 5.
            iProtokollID += 1

            If useSeparateConnection Then
                man.MainDevice.Use2ndConnection = True
            End If

            sWhere = "(Mandant = " & man.Id & ")"
            sWhere &= " AND (JobID = " & jobID & ")"
            sWhere &= " AND (ID = " & iProtokollID & ")"

            ' If a row with the computed key already exists, every column except the key is
            ' overwritten. Otherwise a new row is inserted with the same values.
            If man.MainDevice.Lookup.RowExists("ID", "abaMdeProtokoll", sWhere) Then
                sNext = " UPDATE abaMdeProtokoll"
                sNext &= " SET ProtokollTyp = " & lProtokollTyp

                sNext &= ", MdeMachineID = " & SqlStrings.ToSqlString(machineID)
                sNext &= ", MdeSessionId = " & MdeSessionId
                sNext &= ", MdeBelID = " & mdeBelegID
                sNext &= ", MdeBelegKennzeichen = " & SqlStrings.ToSqlString(mdeBelegKennzeichen)
                sNext &= ", MdeBelegart = " & SqlStrings.ToSqlString(mdeBelegArt)

                sNext &= ", Belegnummer = " & SqlStrings.ToSqlString(belegnummer)

                ' On this update path only dates rejected by IsValidDate are written as NULL.
                If DateTimeHelper.IsValidDate(belegdatum) Then
                    sNext &= ", Belegdatum = " & DateTimeHelper.DateToAdo(belegdatum, True)
                Else
                    sNext &= ", Belegdatum = NULL"
                End If

                sNext &= ", Belegjahr = " & belegjahr
                ' Target fields are cut with Left to 3, 50, 20, 50 and 3 characters for
                ' BelegKennzeichen, Belegart, Empfaenger, Matchcode and Wkz. belegnummer, machine
                ' ID and error text are written uncut. Left on Nothing returns an empty string.
                sNext &= ", BelegKennzeichen = " & SqlStrings.ToSqlString(Left(zielBelegkennzeichen, 3))
                sNext &= ", Belegart = " & SqlStrings.ToSqlString(Left(zielBelegart, 50))

                sNext &= ", Empfaenger = " & SqlStrings.ToSqlString(Left(empfaenger, 20))
                sNext &= ", Matchcode = " & SqlStrings.ToSqlString(Left(matchcode, 50))

                sNext &= ", Wkz = " & SqlStrings.ToSqlString(Left(wkz, 3))
                sNext &= ", BelegID = " & belegID

                sNext &= ", Anzahl1 = " & anzahl1
                sNext &= ", Anzahl2 = " & anzahl2

                ' Str always uses a dot as the decimal separator, whatever the current culture,
                ' which suits the SQL text. It adds a leading space for values that are not
                ' negative; 12,5 under a German culture becomes ' 12.5'.
                sNext &= ", Betrag1 = " & Str(betrag)
                sNext &= ", Betrag2 = " & Str(betrag2)

                sNext &= ", Fehlertext = " & SqlStrings.ToSqlString(fehlerText)
                sNext &= " WHERE " & sWhere

                man.MainDevice.GenericConnection.ExecuteNonQuery(sNext, True, False)

            Else
                Dim lSpalten As String
                Dim lWerte As String

                lSpalten = "Mandant, JobID, ID"
                lWerte = man.Id & ", " & jobID & ", " & iProtokollID

                lSpalten &= ", ProtokollTyp"

                lSpalten &= ", MdeMachineID"
                lSpalten &= ", MdeSessionId"
                lSpalten &= ", MdeBelID"
                lSpalten &= ", MdeBelegKennzeichen"
                lSpalten &= ", MdeBelegart"

                lSpalten &= ", Belegnummer"
                lSpalten &= ", Belegdatum"
                lSpalten &= ", Belegjahr"
                lSpalten &= ", BelegKennzeichen"
                lSpalten &= ", Belegart"

                lSpalten &= ", Empfaenger"
                lSpalten &= ", Matchcode"

                lSpalten &= ", Wkz"

                lSpalten &= ", BelegID"

                lSpalten &= ", Anzahl1"
                lSpalten &= ", Anzahl2"
                lSpalten &= ", Betrag1"
                lSpalten &= ", Betrag2"

                lSpalten &= ", Fehlertext"

                lWerte &= ", " & lProtokollTyp

                lWerte &= ", " & SqlStrings.ToSqlString(machineID)
                lWerte &= ", " & MdeSessionId
                lWerte &= ", " & mdeBelegID
                lWerte &= ", " & SqlStrings.ToSqlString(mdeBelegKennzeichen)
                lWerte &= ", " & SqlStrings.ToSqlString(mdeBelegArt)

                lWerte &= ", " & SqlStrings.ToSqlString(belegnummer)

                ' The insert path also writes NULL for the fixed date literal in this condition, a
                ' date the update path above writes as a value.
                If DateTimeHelper.IsValidDate(belegdatum) And belegdatum <> #12/30/1899# Then
                    lWerte &= ", " & DateTimeHelper.DateToAdo(belegdatum, True)
                Else
                    lWerte &= ", NULL"
                End If

                lWerte &= ", " & belegjahr
                lWerte &= ", " & SqlStrings.ToSqlString(Left(zielBelegkennzeichen, 3))
                lWerte &= ", " & SqlStrings.ToSqlString(Left(zielBelegart, 50))

                lWerte &= ", " & SqlStrings.ToSqlString(Left(empfaenger, 20))
                lWerte &= ", " & SqlStrings.ToSqlString(Left(matchcode, 50))
                lWerte &= ", " & SqlStrings.ToSqlString(Left(wkz, 3))

                lWerte &= ", " & belegID


                lWerte &= ", " & anzahl1
                lWerte &= ", " & anzahl2
                lWerte &= ", " & Str(betrag)
                lWerte &= ", " & Str(betrag2)

                lWerte &= ", " & SqlStrings.ToSqlString(fehlerText)

                sNext = "INSERT INTO abaMdeProtokoll(" & lSpalten & ") VALUES (" & lWerte & ")"

                man.MainDevice.GenericConnection.ExecuteNonQuery(sNext, True, False)
            End If

            If useSeparateConnection Then
                man.MainDevice.Use2ndConnection = False
            End If

            ' Disposing releases the per-job lock only after the statement has run, so the next
            ' writer of this job reads the new maximum.
            sem.Dispose()

            Return True

        Catch lException As Exception
            If useSeparateConnection Then
                man.MainDevice.Use2ndConnection = False
            End If
            ' On failure the semaphore is released through ToolsErrors and the original exception
            ' is rethrown unchanged.
            ToolsErrors.DisposeSemaphore(sem)
            Throw

        End Try
    End Function


    ''' <summary>
    ''' gibt den Verursacher der Fertigung fuer einen konkreten FA-Beleg zurueck
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="faBelID">Fertigungsauftrag InterneNummer</param>
    ''' <param name="verursacherTyp">Typ des Verursachers (derzeit noch "VK" auswerten)</param>
    ''' <returns>eindeutige BelNr des vorlaufespflichtigen Beleges</returns>
    ''' <remarks></remarks>
    Public Shared Function FaGetVerursacherID(ByVal man As Mandant, ByVal faBelID As Integer, ByVal verursacherTyp As String) As Integer
        Dim sql As New Text.StringBuilder
        Try
            ' The type is compared in upper case, so 'vk' is accepted. A Nothing argument throws
            ' NullReferenceException here, and any other type throws NotSupportedException.
            Select Case verursacherTyp.ToUpperInvariant()
                Case "VK"
                    sql.Append("SELECT DISTINCT KHKVKBelegePositionen.BelID")
                    sql.Append(" FROM KHKVKBelegePositionen WITH (ReadUncommitted)")
                    sql.Append("  INNER JOIN ELBELORPpsFaBelegeBedarfVerursacher WITH (ReadUncommitted)")
                    sql.Append("   ON ELBELORPpsFaBelegeBedarfVerursacher.Mandant = KHKVKBelegePositionen.Mandant")
                    sql.Append("   AND ELBELORPpsFaBelegeBedarfVerursacher.VerursacherID = KHKVKBelegePositionen.BelPosID")
                    sql.AppendFormat(" WHERE (ELBELORPpsFaBelegeBedarfVerursacher.Mandant = {0})", man.Id.ToString)
                    sql.AppendFormat("  AND (ELBELORPpsFaBelegeBedarfVerursacher.BelID = {0})", faBelID.ToString)
                    ' The VK case pairs VerursacherTyp 0 with the join on sales-document positions
                    ' above.
                    sql.Append("  AND (VerursacherTyp = 0)")
                    Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString())
                        ' Only the first BelID is returned. Without an ORDER BY, which causing
                        ' sales document comes first when there are several is left to the
                        ' database.
                        If (reader.Read()) Then
                            Dim ret As Integer = 0
                            ret = reader.GetInt32("BelID")
                            reader.Close()
                            Return ret
                        End If
                        reader.Close()
                        Return 0
                    End Using

                Case Else
                    Throw New NotSupportedException("VerursacherTyp " & verursacherTyp.ToString)

            End Select
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' gibt die Anzahl der Zielbelege des Verursachers für eine Fertigung zurück
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="faBelIdList">Komma getrennte Liste der Fertigungsauftrag InterneNummer</param>
    ''' <param name="verursacherTyp">Typ des Verursachers (derzeit noch "VK" auswerten)</param>
    ''' <returns>Anzahl der Empfänger des Verursachers der FA-Fertigung</returns>
    ''' <remarks></remarks>
    Public Shared Function FaGetVerursacherEmpfaengerAnzahl(ByVal man As Mandant, ByVal faBelIdList As String, ByVal verursacherTyp As String) As Integer
        Dim sql As New Text.StringBuilder
        Dim receivers As Integer = 0
        Try

            Select Case verursacherTyp.ToUpperInvariant()
                Case "VK"
                    ' nur ganzzahlige IDs in die Liste übernehmen
                    Dim ids As New List(Of String)
                    ' Example: '12, x,7' keeps 12 and 7, because Integer.TryParse accepts
                    ' surrounding spaces and rejects 'x'. The IDs are formatted back from integers
                    ' before being joined into the IN list. A Nothing list, or one without valid
                    ' IDs, returns 0 without a query.
                    If faBelIdList IsNot Nothing Then
                        For Each part As String In faBelIdList.Split(","c)
                            Dim id As Integer
                            If Integer.TryParse(part, id) Then ids.Add(id.ToString())
                        Next
                    End If
                    If ids.Count = 0 Then Return 0

                    sql.Append("SELECT DISTINCT KHKVKBelege.A0Empfaenger")
                    sql.Append(" FROM ELBELORPpsFaBelegeBedarfVerursacher WITH (ReadUncommitted)")
                    ' The INNER JOIN that follows compares columns of KHKVKBelegePositionen.
                    ' Causes without a matching sales position therefore drop out, just as with an
                    ' inner join.
                    sql.Append("  LEFT JOIN KHKVKBelegePositionen WITH (ReadUncommitted)")
                    sql.Append("   ON ELBELORPpsFaBelegeBedarfVerursacher.Mandant = KHKVKBelegePositionen.Mandant")
                    sql.Append("   AND ELBELORPpsFaBelegeBedarfVerursacher.VerursacherID = KHKVKBelegePositionen.BelPosID")
                    sql.Append("  INNER JOIN KHKVKBelege WITH (ReadUncommitted)")
                    sql.Append("   ON KHKVKBelege.Mandant = KHKVKBelegePositionen.Mandant")
                    sql.Append("   AND KHKVKBelege.BelID = KHKVKBelegePositionen.BelID")
                    sql.AppendFormat(" WHERE (ELBELORPpsFaBelegeBedarfVerursacher.Mandant = {0})", man.Id.ToString)
                    sql.AppendFormat("  AND (ELBELORPpsFaBelegeBedarfVerursacher.BelID IN ({0}))", String.Join(", ", ids))
                    sql.Append("  AND (VerursacherTyp = 0)")
                    Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString())
                        ' Rows are distinct recipients, so counting them gives the number of
                        ' customers. For example, three positions on two documents of the same
                        ' customer count as 1.
                        While reader.Read()
                            receivers += 1
                        End While
                        reader.Close()
                    End Using

                    Return receivers

                Case Else
                    Throw New NotSupportedException("VerursacherTyp " & verursacherTyp.ToString)

            End Select

        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' gibt die Lagerbewegungsrichtung durch den Kennzeichen zurück
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="belegkennzeichen">Belegkennzeichen</param>
    ''' <returns>Success: Bestandswirkung 
    ''' +1 =Bestandsaufbau
    ''' -1 =Bestandsabbau
    ''' 
    ''' bei kein Bestandsaufbau/Abbau
    ''' 0 
    ''' Warning:  Fehlermeldung
    ''' Error:  Fehlermeldung</returns>
    ''' <remarks></remarks>
    Public Shared Function BelegartLagerbewegungsrichtung(ByVal man As Mandant, ByVal belegkennzeichen As String) As Short
        Dim strWhere As String
        Dim strTo As String
        Dim rs As IGenericRecordset
        Dim sqlString As String
        Dim where As String

        ' Search order: purchase types, then sales types, then stock movement types. The first
        ' table that holds the code supplies the value, and an empty or unknown code gives 0.
        Dim bestandswirkung As Short = 0
        BelegartLagerbewegungsrichtung = 0

        If Info.IsNullOrEmpty(belegkennzeichen) Then Exit Function

        '''''''''''''' EK
        where = "Kennzeichen"
        strTo = "KHKEKBelegarten"
        strWhere = "Kennzeichen = " & SF.SqlStrings.ToSqlString(belegkennzeichen)

        If man.MainDevice.Lookup.RowExists(where, strTo, strWhere) Then
            sqlString = "SELECT LagerbuchungWirkung "
            sqlString &= " FROM " & strTo & " WHERE " & strWhere
            ' RowExists runs first and the column is then read in a second query. For document
            ' types the column is LagerbuchungWirkung; stock movements use Bestandswirkung in the
            ' third block.
            rs = man.MainDevice.GenericConnection.OpenRecordset(sqlString, True)
            If Not (rs.BOF Or rs.EOF) Then
                bestandswirkung = ConversionHelper.ToInt16(rs("LagerbuchungWirkung"))
            End If
            rs.Close()
            rs.Dispose()
            BelegartLagerbewegungsrichtung = bestandswirkung
            Exit Function
        End If

        ''''''''''''''''''''''''' VK
        where = "Kennzeichen"
        strTo = "KHKVKBelegarten"
        strWhere = "Kennzeichen = " & SF.SqlStrings.ToSqlString(belegkennzeichen)

        If man.MainDevice.Lookup.RowExists(where, strTo, strWhere) Then
            sqlString = " SELECT LagerbuchungWirkung "
            sqlString &= " FROM " & strTo & " WHERE " & strWhere
            rs = man.MainDevice.GenericConnection.OpenRecordset(sqlString, True)
            If Not (rs.BOF Or rs.EOF) Then
                bestandswirkung = ConversionHelper.ToInt16(rs("LagerbuchungWirkung"))
            End If
            rs.Close()
            rs.Dispose()
            BelegartLagerbewegungsrichtung = bestandswirkung
            Exit Function
        End If

        ''''''''''''''''''''''''' Lagerbewegung
        where = "Bewegungsart"
        strTo = "ELBELORLagerbewegungsarten"
        strWhere = "Bewegungsart = " & SF.SqlStrings.ToSqlString(belegkennzeichen)

        If man.MainDevice.Lookup.RowExists(where, strTo, strWhere) Then
            sqlString = " SELECT Bestandswirkung "
            sqlString &= " FROM " & strTo & " WHERE " & strWhere
            rs = man.MainDevice.GenericConnection.OpenRecordset(sqlString, True)
            If Not (rs.BOF Or rs.EOF) Then
                bestandswirkung = ConversionHelper.ToInt16(rs("Bestandswirkung"))
            End If
            rs.Close()
            rs.Dispose()
            BelegartLagerbewegungsrichtung = bestandswirkung
            Exit Function
        End If
        Return BelegartLagerbewegungsrichtung
    End Function


    ''' <summary>
    ''' konvertiert den Kontoarten-Kurzcode in OL-Kurzcode oder umgekehrt
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="empfaenger">der zu kodierende oder dekodierende Kontowert</param>
    ''' <param name="konvertToKontoFormatMDE">Kontowert wird nach MDE-Konto-Format transformiert (True) bzw zurück konvertiert (False)</param>
    ''' <returns>konvertierter Kontowert</returns>
    ''' <remarks></remarks>
    Public Shared Function KonvertMdeKonto(ByVal man As Mandant, ByVal empfaenger As String, ByVal konvertToKontoFormatMDE As Boolean) As String

        ' Only the first character of the account is translated; Mid from 2 keeps the rest.
        ' Towards MDE format, a leading non-digit equal to the OL debtor or creditor letter of
        ' this mandant is replaced by the matching MDE identifier. The reverse direction maps a
        ' leading digit back to the OL letter. Anything else comes back unchanged.
        KonvertMdeKonto = ConversionHelper.ToString(empfaenger)
        If konvertToKontoFormatMDE Then
            ' Kontoformat 1 (MDE) oder 2 (Office line) wird konvertiert
            If Not IsNumeric(Left(KonvertMdeKonto, 1)) Then
                ' UCase makes the comparison case-insensitive on the input side, so a lower-case
                ' leading letter also matches.
                If UCase(Left(KonvertMdeKonto, 1)) = MdeEnum.MDE_KONTOART_IDENT_DEBITOR_OL(man) Then
                    KonvertMdeKonto = MdeEnum.MDE_KONTOART_IDENT_DEBITOR_MDE & Mid(KonvertMdeKonto, 2)
                ElseIf UCase(Left(KonvertMdeKonto, 1)) = MdeEnum.MDE_KONTOART_IDENT_KREDITOR_OL(man) Then
                    KonvertMdeKonto = MdeEnum.MDE_KONTOART_IDENT_KREDITOR_MDE & Mid(KonvertMdeKonto, 2)
                End If
            End If
        Else
            ' Kontoformat 2 (Office line) oder 1 (MDE) wird konvertiert
            If IsNumeric(Left(KonvertMdeKonto, 1)) Then
                ' The reverse branch runs only when the first character is numeric, and only the
                ' MDE identifiers are compared.
                If UCase(Left(KonvertMdeKonto, 1)) = MdeEnum.MDE_KONTOART_IDENT_DEBITOR_MDE Then
                    KonvertMdeKonto = MdeEnum.MDE_KONTOART_IDENT_DEBITOR_OL(man) & Mid(KonvertMdeKonto, 2)
                ElseIf UCase(Left(KonvertMdeKonto, 1)) = MdeEnum.MDE_KONTOART_IDENT_KREDITOR_MDE Then
                    KonvertMdeKonto = MdeEnum.MDE_KONTOART_IDENT_KREDITOR_OL(man) & Mid(KonvertMdeKonto, 2)
                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' liefert den Empfaenger der aufgefassten EK-Bestellung
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="vorID">interne Vorgangsnummer</param>
    ''' <returns>Empfänger des EK-Vorgangs</returns>
    ''' <remarks></remarks>
    Public Shared Function VorgangEkGetEmpfaenger(ByVal man As Mandant, ByVal vorID As Integer) As String
        VorgangEkGetEmpfaenger = String.Empty
        ' A vorID of 0 or less returns an empty string without a query. Otherwise the Empfaenger
        ' of the purchase process for this mandant is returned, with String.Empty as the default
        ' for a missing row.
        If vorID <= 0 Then Exit Function

        Dim sWhere As String
        Dim strEmpfaenger As String

        sWhere = String.Format("(Mandant = {0}) AND (VorID = {1})", man.Id, vorID)
        strEmpfaenger = ConversionHelper.ToString(man.MainDevice.Lookup.GetString("Empfaenger", "KHKEKVorgaenge", sWhere, String.Empty))

        Return strEmpfaenger
    End Function

    ''' <summary>
    ''' liefert den Empfaenger der aufgefassten VK-Bestellung
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="vorID">interne Vorgangsnummer</param>
    ''' <returns>Empfänger des VK-Vorgangs</returns>
    ''' <remarks></remarks>
    Public Shared Function VorgangVkGetEmpfaenger(ByVal man As Mandant, ByVal vorID As Integer) As String
        VorgangVkGetEmpfaenger = String.Empty
        ' Same as VorgangEkGetEmpfaenger, but reading the sales processes in KHKVKVorgaenge.
        If vorID <= 0 Then Exit Function

        Dim sWhere As String
        Dim strEmpfaenger As String

        sWhere = String.Format("(Mandant = {0}) AND (VorID = {1})", man.Id, vorID)
        strEmpfaenger = man.MainDevice.Lookup.GetString("Empfaenger", "KHKVKVorgaenge", sWhere, String.Empty)

        Return strEmpfaenger
    End Function


    ''' <summary>
    ''' File.Copy without the overwrite flag fails when the destination exists. That case and any
    ''' other failure is logged to the mandant's ApplicationStateInfo and reported as False.
    ''' </summary>
    Public Shared Function FileCopy(ByVal man As Mandant, ByVal filename As String, ByVal destination As String) As Boolean
        Try
            IO.File.Copy(filename, destination)
            Return True
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, man.ApplicationStateInfo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' File.Delete does not throw for a missing file. Other failures are logged and swallowed, so
    ''' the caller cannot tell whether the file is gone.
    ''' </summary>
    Public Sub FileDelete(ByVal man As Mandant, ByVal filename As String)
        Try
            IO.File.Delete(filename)
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, man.ApplicationStateInfo)
        End Try
    End Sub

    ''' <summary>
    ''' Einkauf reads the purchase document types and every other Erfassungsart reads the sales
    ''' types. Any lookup exception counts as no pallets.
    ''' </summary>
    Public Shared Function BelegartMitPaletten(ByVal man As Mandant, ByVal belegKennzeichen As String, ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart) As Boolean
        Dim b As Boolean = False
        Dim table As String

        If erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf Then
            table = "KHKEKBelegarten"
        Else
            table = "KHKVKBelegarten"
        End If

        Try
            b = man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_MitPaletten", table, String.Format("Kennzeichen = {0}", SF.SqlStrings.ToSqlString(belegKennzeichen)))
        Catch ex As Exception
            b = False
        End Try

        Return b
    End Function

    Public Shared Function BelegartMitPalettenErfassung(ByVal man As Mandant, ByVal beleg As Beleg) As Boolean
        If beleg Is Nothing Then
            Throw New ArgumentNullException("beleg")
        End If
        Return BelegartMitPalettenErfassung2(man, beleg.Kennzeichen)
    End Function

    ''' <summary>
    ''' Reads USER_MitPalettenErfassung from the table that holds the code. An empty or Nothing
    ''' code, or a code in neither table, returns the default False.
    ''' </summary>
    Public Shared Function BelegartMitPalettenErfassung2(ByVal man As Mandant, ByVal belegkennzeichen As String) As Boolean
        If belegkennzeichen = String.Empty Then Exit Function

        Dim strWhere As String
        Dim strTo As String
        Dim strField As String
        Dim bEK, bVK As Boolean
        Dim b As Boolean

        strField = "Kennzeichen"

        strTo = "KHKEKBelegarten"
        strWhere = "Kennzeichen = " & SF.SqlStrings.ToSqlString(belegkennzeichen)
        ' Existence is tested by reading Kennzeichen back and comparing it with the input. The
        ' default String.Empty makes a missing row compare unequal.
        bEK = belegkennzeichen = man.MainDevice.Lookup.GetString(strField, strTo, strWhere, String.Empty)


        strTo = "KHKVKBelegarten"
        bVK = belegkennzeichen = man.MainDevice.Lookup.GetString(strField, strTo, strWhere, String.Empty)

        ' If the code exists in both tables, the purchase table is used below, because bEK is
        ' tested first.
        If Not bEK And Not bVK Then Exit Function

        strField = "USER_MitPalettenErfassung"
        strWhere = String.Format("Kennzeichen = {0}", SF.SqlStrings.ToSqlString(belegkennzeichen))

        If bEK Then
            strTo = "KHKEKBelegarten"
        ElseIf bVK Then
            strTo = "KHKVKBelegarten"
        End If

        strField = "USER_MitPalettenErfassung"
        Try
            b = man.MainDevice.Lookup.GetBoolean(strField, strTo, strWhere, False)
        Catch ex As Exception
            b = False
        End Try

        Return b
    End Function

    ''' <summary>
    ''' Loads an MDE transfer file line by line into abaMDEFileData within one database transaction.
    ''' First the licence for the MDE application matching the document type is checked and the
    ''' session ID is validated. Each accepted line becomes one row keyed by mandant, sessionId and
    ''' line number. After the file is closed, the device is validated. A failed device check
    ''' returns False, but the rows are still committed. Exceptions roll back, close the file and
    ''' are logged to errors.
    ''' </summary>
    Public Shared Function ReadMdeFileInTable(ByVal man As Mandant, ByVal sessionId As Integer, ByVal mdeBelegArt As String, ByVal filename As String, ByRef addIn As Object, ByRef errors As ApplicationStateInfo) As Boolean
        Dim lNext As String
        Dim lSpalten As String
        Dim lWerte As String
        Dim istAblehnung As Boolean
        Dim strSatzart As String
        Dim strSatzartKennzeichen As String
        Dim strSatzinhalt As String
        Dim strLine As String
        Dim iSatzart As String
        Dim fileNum As Integer
        Dim lPosNum As Integer
        Dim iIstAbfertigung As Integer
        Dim doTransaction As Boolean
        Dim strFile As String
        Dim strVerursacherKto As String = String.Empty

        Try
            ReadMdeFileInTable = False

            lPosNum = CInt(0)
            iIstAbfertigung = CInt(0)

            If errors Is Nothing Then
                errors = New ApplicationStateInfo
            End If

            ' The tests run in a fixed order and the first match wins. A type flagged both EK and
            ' VK is licensed as EK, and BestellDispo types also use the EK application.
            Dim appId As MdeEnum.SECURITY_APPS = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_UNKNOWN

            If MdeBelegarten.MdeBelegartIstEK(man, mdeBelegArt) Then
                appId = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_EK
            ElseIf MdeBelegarten.MdeBelegartIstVK(man, mdeBelegArt) Then
                appId = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_VK
            ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(man, mdeBelegArt) Then
                appId = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_LAGER
            ElseIf MdeBelegarten.MdeBelegartIstInventur(man, mdeBelegArt) Then
                appId = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_INV
            ElseIf MdeBelegarten.MdeBelegartIstKommissionierung(man, mdeBelegArt) Then
                appId = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_KOMMISSIONIERUNG
            ElseIf MdeBelegarten.MdeBelegartIstPPS(man, mdeBelegArt) Then
                appId = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_PPS
            ElseIf MdeBelegarten.MdeBelegartIstBestellDispo(man, mdeBelegArt) Then
                appId = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_EK
            Else
                appId = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_UNKNOWN
            End If

            Dim appName As String = Security.GetSecurityAppName(appId)

            ' Exit Function returns the False assigned above. Licence messages are collected in
            ' errors.
            If (Not Security.Lizenzpruefung(man, appId, addIn, False, errors)) Then Exit Function

            ' A session ID of 0 or less is rejected with error 5402 before the file is opened.
            If (sessionId <= 0) Then
                errors.AppendError(5402, MdeConst.LoadResString(1002))
                Exit Function
            End If

            If Err.Number Then Err.Clear()

            fileNum = FreeFile()

            strFile = filename

            Try
                ' The file is opened shared for reading. If that fails, error 5401 is added and
                ' False is returned before any transaction has started.
                FileOpen(fileNum, strFile, OpenMode.Input, OpenAccess.Default, OpenShare.Shared)
            Catch ex As Exception
                errors.AppendError(5401, StringHelper.ReplaceString(MdeConst.LoadResString(1001), Err.Description))
                Return False
            End Try

            ' The transaction begins only once the file is open. doTransaction tells the Catch
            ' block whether a rollback is needed.
            man.MainDevice.GenericConnection.BeginTransaction()
            doTransaction = True

            Do While Not EOF(fileNum)
                istAblehnung = False

                strSatzart = String.Empty
                strSatzartKennzeichen = String.Empty
                strSatzinhalt = String.Empty

                strLine = String.Empty

                strLine = LineInput(fileNum)

                ' lPosNum counts every line, including rejected ones, so PosID can have gaps. For
                ' example, lines of type 10, 55 and 30 are stored with PosID 1 and 3.
                lPosNum += 1

                ' The record type is the first two characters. Their numeric value selects the
                ' case below, and lines whose prefix matches none of the listed numbers are
                ' skipped.
                iSatzart = Left(strLine, 2)

                lSpalten = "Mandant, sessionId, PosID"
                lWerte = man.Id & ", " & sessionId & ", " & lPosNum

                ' Classes: 10, 11 and 13 give S; 30, 32, 34, 36, 37, 38 and 40 give A; 39 gives K;
                ' 99 gives X. The letter is stored in MdeType, the two-character prefix in Satzart
                ' and the trimmed rest of the line in Satzinhalt.
                Select Case ConversionHelper.ToInt32(iSatzart)
                    Case 10
                        strSatzart = "S"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))
                        ' The content of the most recent type 10 line is kept and written as
                        ' MachineID of every following row. Lines before the first type 10 get an
                        ' empty value. The last value is also the account passed to
                        ' ValidateMdeDevice.
                        strVerursacherKto = strSatzinhalt

                    Case 11
                        strSatzart = "S"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case 13
                        strSatzart = "S"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case 30
                        iIstAbfertigung += 1
                        strSatzart = "A"
                        strSatzartKennzeichen = iSatzart
                        ' Type 30 content is treated specially. With property 250200421 at 0 it is
                        ' only trimmed. Otherwise every occurrence of the filler is removed, even
                        ' in the middle; with a space as filler, ' A 1 ' becomes 'A1'.
                        If ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200421)) = 0 Then
                            strSatzinhalt = Trim(Mid(strLine, 3))
                        Else
                            strSatzinhalt = Mid(strLine, 3).Replace(MDE_FUELLZEICHEN_TEXT(man), "")
                        End If

                    Case 32
                        strSatzart = "A"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case 34
                        strSatzart = "A"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case 36
                        strSatzart = "A"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case 37
                        strSatzart = "A"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case 38
                        strSatzart = "A"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case 39
                        strSatzart = "K"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case 40
                        strSatzart = "A"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case 99
                        strSatzart = "X"
                        strSatzartKennzeichen = iSatzart
                        strSatzinhalt = Trim(Mid(strLine, 3))

                    Case Else
                        ' Rejected lines produce no row, but they still advance lPosNum.
                        istAblehnung = True
                End Select

                If Not istAblehnung Then
                    lSpalten = lSpalten & ", MdeType, Satzart, Satzinhalt, MachineID"
                    lWerte = lWerte & ", " & SqlStrings.ToSqlString(strSatzart) & ", " & SqlStrings.ToSqlString(strSatzartKennzeichen)
                    lWerte = lWerte & ", " & SqlStrings.ToSqlString(strSatzinhalt)
                    ' MachineID is filled from strVerursacherKto, the content of the last type 10
                    ' line read so far.
                    lWerte = lWerte & ", " & SqlStrings.ToSqlString(strVerursacherKto)

                    lNext = "INSERT INTO abaMDEFileData (" & lSpalten & ") VALUES (" & lWerte & ")"
                    man.MainDevice.GenericConnection.ExecuteNonQuery(lNext)
                End If

            Loop

            ' The file is closed before the device check and the commit, so it is released even if
            ' either of them fails.
            FileClose(fileNum)

            ReadMdeFileInTable = True

            ' A failed device check only sets the result to False. The commit below still runs, so
            ' the imported rows stay in the table.
            If (Not Security.ValidateMdeDevice(man, appId, strVerursacherKto, False, errors)) Then
                ReadMdeFileInTable = False
            End If

            If doTransaction Then
                man.MainDevice.GenericConnection.CommitTransaction()
                doTransaction = False
            End If

        Catch ex As Exception
            ' Rolls back only if the transaction is still open. Once the commit has succeeded,
            ' doTransaction is False and nothing is undone.
            If doTransaction Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                doTransaction = False
            End If
            FileClose(fileNum)
            belnetor.OfficeLine.Integration.Tools.LogError(ex, errors)
        End Try

    End Function


    Public Shared Function TransporteinheitExist(ByVal man As Mandant, ByVal nte As String) As Boolean
        ' An empty or Nothing unit returns False without a query.
        If String.IsNullOrEmpty(nte) Then Return False

        Dim sWhere As String
        sWhere = String.Format("(Mandant = {0}) AND (Transporteinheit = {1})", man.Id, SF.SqlStrings.ToSqlString(nte))

        Return man.MainDevice.Lookup.RowExists("Transporteinheit", "abaTransporteinheiten", sWhere)
    End Function


    ''' <summary>
    ''' Closes a transport unit by setting GeschlossenDatum to today, creating the unit first if it
    ''' does not exist. An already closed unit only adds warning 612 and still returns True. An
    ''' empty unit returns the default False without a message. If errors is passed as Nothing, a
    ''' local object is used, so those messages do not reach the caller.
    ''' </summary>
    Public Shared Function TransporteinheitSchliessen(ByVal man As Mandant, ByVal nte As String, ByVal errors As ApplicationStateInfo) As Boolean
        Try
            If Info.IsNullOrEmpty(nte) Then Exit Function

            If (errors Is Nothing) Then
                errors = New ApplicationStateInfo
            End If

            If Not TransporteinheitExist(man, nte) Then
                Dim errNe As New ApplicationStateInfo
                ' Creation messages are collected in a separate object and folded into one error
                ' 613 text, with the unit and their summary.
                If Not TransporteinheitErstellen(man, nte, Nothing, String.Empty, String.Empty, errNe) Then
                    errors.AppendError(613, StringHelper.ReplaceParameters(MdeConst.LoadResString(612), nte, errNe.GetDescriptionSummary()))
                    Exit Function
                End If
            End If


            Dim strWhere As String = String.Format("(Mandant = {0}) AND (Transporteinheit = {1})", man.Id, SF.SqlStrings.ToSqlString(nte))

            Dim geschlossenDatum As DateTime
            ' DateTime.FromOADate(0) is the default for a missing value. Any other date counts as
            ' closed.
            geschlossenDatum = ConversionHelper.ToDateTime(man.MainDevice.Lookup.GetValue("GeschlossenDatum", "abaTransporteinheiten", strWhere, DateTime.FromOADate(0)))

            If (geschlossenDatum <> DateTime.FromOADate(0)) Then
                errors.AppendWarning(612, StringHelper.ReplaceString(MdeConst.LoadResString(612), nte))
                Return True
            End If


            ' Transporteinheit schließen
            Dim lNext As String

            ' Today is the local date without a time part, so closing twice on the same day would
            ' write the same value.
            lNext = "UPDATE abaTransporteinheiten SET GeschlossenDatum = " & DateTimeHelper.DateToAdo(Today)
            lNext &= " WHERE (Mandant=" & man.Id & ")"
            lNext &= " AND (Transporteinheit = " & SF.SqlStrings.ToSqlString(nte) & ")"

            man.MainDevice.GenericConnection.ExecuteNonQuery(lNext, False, False)
            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Inserts a new transport unit, adding each optional column only when its value is not empty
    ''' per Info.IsNullOrEmpty. If errors is Nothing, a local object is used, which the caller does
    ''' not see.
    ''' </summary>
    Public Shared Function TransporteinheitErstellen(ByVal man As Mandant, ByVal nte As String, ByVal ziellagerplatzID As Integer, ByVal kennzeichen As String, ByVal fahrer As String, ByVal errors As ApplicationStateInfo) As Boolean
        Try
            If (errors Is Nothing) Then
                errors = New ApplicationStateInfo
            End If

            ' An empty unit is rejected with error 613 and the default False.
            If Info.IsNullOrEmpty(nte) Then
                errors.AppendError(613, StringHelper.ReplaceString(MdeConst.LoadResString(613), nte))
                Exit Function
            End If

            ' An existing unit is also rejected with code 613, but with resource text 614, so
            ' creating the same unit twice returns False.
            If TransporteinheitExist(man, nte) Then
                errors.AppendError(613, StringHelper.ReplaceString(MdeConst.LoadResString(614), nte))
                Exit Function
            End If

            Dim lNext As String

            Dim lSpalten As String = "Mandant, Transporteinheit"
            Dim lWerte As String = man.Id & ", " & SF.SqlStrings.ToSqlString(nte)

            If Not Info.IsNullOrEmpty(ziellagerplatzID) Then
                lSpalten &= ", ZiellagerplatzID"
                lWerte &= "," & ziellagerplatzID
            End If

            If Not Info.IsNullOrEmpty(kennzeichen) Then
                lSpalten &= ", Kennzeichen"
                lWerte &= "," & SF.SqlStrings.ToSqlString(kennzeichen)
            End If

            If Not Info.IsNullOrEmpty(fahrer) Then
                lSpalten &= ", Fahrer"
                lWerte &= "," & SF.SqlStrings.ToSqlString(fahrer)
            End If

            lNext = "INSERT INTO abaTransporteinheiten" & String.Empty
            lNext &= " (" & lSpalten & ")"
            lNext &= " VALUES (" & lWerte & ")"

            man.MainDevice.GenericConnection.ExecuteNonQuery(lNext)
            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Compares the length of value with the column size reported by the schema provider. A longer
    ''' value returns True, sets fehlerString and, with raiseErr, raises error 5701. Len(Nothing) is
    ''' 0, so Nothing never overflows. Otherwise the result is the default False and fehlerString is
    ''' empty.
    ''' </summary>
    Public Shared Function OverFieldSize(ByVal man As Mandant, ByVal table As String, ByVal field As String, ByVal value As String, ByRef fehlerString As String, ByVal raiseErr As Boolean) As Boolean
        Dim sqlSerialLen As Integer
        Dim dimSerialLen As Integer

        Try
            sqlSerialLen = Len(value)
            dimSerialLen = man.MainDevice.SchemaInfoProvider.TryGetDefinedColumnSize(table, field)

            fehlerString = String.Empty
            ' Example: a 25-character value against a 20-character column returns True, and
            ' fehlerString names the field and the 20.
            If sqlSerialLen > dimSerialLen Then
                OverFieldSize = True
                fehlerString = StringHelper.ReplaceParameters(MdeConst.LoadResString(702), field, dimSerialLen)
                If raiseErr Then
                    Err.Raise(5701, , fehlerString)
                End If
            End If
        Catch

            Throw
        End Try
    End Function


    ''' <summary>
    ''' prüft anhand der referenzBelegID, ob der Abfertigungsbeleg als MDE-Sollbeleg vorhanden ist
    ''' </summary>
    ''' <param name="man">Wawi.Mandant</param>
    ''' <param name="mdeBeleg">zu prüfender MdeBeleg</param>
    ''' <returns>Gibt True zurück, falls der abzufertigende Beleg als Sollbeleg vorhanden ist</returns>
    ''' <remarks></remarks>
    Public Shared Function MdeSollbelegExist(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg) As Boolean

        ' Without a reference machine ID and a positive reference MDE ID, no query runs and False
        ' is returned. When the query finds no row, the function ends with the default False.
        If Not String.IsNullOrEmpty(mdeBeleg.ReferenzMachineID) AndAlso mdeBeleg.ReferenzMdeBelID > 0 Then
            Dim sqlCmd As IGenericCommand = Nothing
            sqlCmd = SqlMdeBeleg.MdeSollbelegKeySelectCommand(man, mdeBeleg, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD)

            ' The key query comes from SqlMdeBeleg in standard save mode, and only the existence
            ' of a first row matters.
            Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlCmd.DynamicSql)
                If reader.Read Then
                    reader.Close()
                    Return True
                Else
                    reader.Close()
                End If
            End Using
        Else
            Return False
        End If

    End Function


    Public Shared Function MdeSollbelegExist(ByVal man As Mandant, ByVal referenzBelId As Integer, ByVal referenzTyp As String, ByVal sammelbeleg As Boolean, ByVal statusAll As Boolean, Optional ByVal mdeBelegArt As String = "", Optional ByVal filterClause As String = "") As Boolean
        ' Forwards to the overload with mdeBeleg Nothing, leaving everything else to
        ' SqlMdeBeleg.MdeSollbelegeClause.
        Return MdeSollbelegExist(man, referenzBelId, referenzTyp, sammelbeleg, statusAll, Nothing, mdeBelegArt, filterClause)
    End Function

    Public Shared Function MdeSollbelegExist(ByVal man As Mandant, ByVal referenzBelId As Integer, ByVal referenzTyp As String, ByVal sammelbeleg As Boolean, ByVal statusAll As Boolean, ByVal mdeBeleg As MdeBeleg, Optional ByVal mdeBelegArt As String = "", Optional ByVal filterClause As String = "") As Boolean

        MdeSollbelegExist = False

        Dim lWhere As String = String.Empty

        ' The whole WHERE clause is built by SqlMdeBeleg.MdeSollbelegeClause. This method only
        ' checks whether abaMdeBelege has any row that satisfies it.
        lWhere = SqlMdeBeleg.MdeSollbelegeClause(man, referenzBelId, referenzTyp, sammelbeleg, statusAll, mdeBeleg, mdeBelegArt, filterClause)

        Try
            Dim lSqlCmd As System.Text.StringBuilder = New System.Text.StringBuilder

            lSqlCmd.Append("SELECT 1 FROM abaMdeBelege WITH(ReadUncommitted)")
            lSqlCmd.AppendFormat(" WHERE {0}", lWhere)

            Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(lSqlCmd.ToString)
                If reader.Read Then
                    reader.Close()
                    Return True
                Else
                    reader.Close()
                End If
            End Using
        Catch
            Throw
        End Try
    End Function


    Public Shared Function MdeSollbelegPosExist(ByVal man As Mandant, ByVal referenzBelPosId As Integer, ByVal referenzBelPosStId As Integer, ByVal referenzTyp As String, ByVal statusAll As Boolean, ByVal mdeBelegArt As String, ByVal filterClause As String) As Boolean
        If statusAll Then
            ' The two branches differ only in the sixth argument, which is False when statusAll is
            ' set and True otherwise. The document ID is always passed as 0.
            Return Wawi.MDE.DataAccess.MdeBelegFreigabeDataProvider.MdeSollbelegPosExist(man, referenzTyp, 0, referenzBelPosId, referenzBelPosStId, False, False, mdeBelegArt, filterClause)
        Else
            Return Wawi.MDE.DataAccess.MdeBelegFreigabeDataProvider.MdeSollbelegPosExist(man, referenzTyp, 0, referenzBelPosId, referenzBelPosStId, True, False, mdeBelegArt, filterClause)
        End If
    End Function

    ''' <summary>
    ''' prüft die InterneNummer des Zielbelegs aufgrund des MDE-Sollbelegs
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="mdeBelegArt">Belegart Kennzeichen</param>
    ''' <param name="referenzBelId">Interne Belegnummer des referenzierten Ausgangsbelegs</param>
    ''' <param name="mdeSollBeleg">abzufertigender MDE-Sollbeleg</param>
    ''' <returns>InterneNummer des zugehörigen Zielbelegs</returns>
    ''' <remarks></remarks>
    Public Shared Function glGetOLZielbelegID(ByVal man As Mandant _
                                                  , ByVal mdeBelegArt As String _
                                                  , ByVal referenzBelId As Integer _
                                                  , ByVal mdeSollBeleg As MdeBeleg _
                                                  ) As Integer

        Dim rs As IGenericRecordset = Nothing
        Dim lBelId As Integer = 0
        Dim lWhere As System.Text.StringBuilder
        Dim lSqlStr As System.Text.StringBuilder

        Try

            'Bestimmen der BelId des zugehörigen Zielbelegs

            If referenzBelId <= 0 Then
                ' A reference ID of 0 or less has no target document and returns 0 without a
                ' query.
                Return 0
            End If

            ' Selects MDE documents of this document code with IstSollBeleg 0 that reference the
            ' source document and have already produced a target document, shown by a positive
            ' BelIdELBELOR.
            lWhere = New System.Text.StringBuilder
            lWhere.AppendFormat("(Mandant = {0})", man.Id)
            lWhere.AppendFormat(" AND (MdeBelegkennzeichen = {0})", SF.SqlStrings.ToSqlString(mdeBelegArt))
            lWhere.Append(" AND (IstSollBeleg = 0)")
            lWhere.AppendFormat(" AND (ReferenzBelID = {0})", referenzBelId)
            lWhere.Append(" AND (BelIdELBELOR > 0)")

            ' In the Sollbeleg continuation mode the search is narrowed to documents created from
            ' the given MDE Sollbeleg, matched by its machine, session and MDE ID. With
            ' mdeSollBeleg Nothing, no narrowing is applied even in that mode.
            If MdeBelegarten.MdeBelegartZielbelegFortsetzenModus(man, mdeBelegArt) = MdeEnum.MdeZielbelegFortsetzenModus.Sollbeleg Then
                If Not mdeSollBeleg Is Nothing Then
                    lWhere.AppendFormat(" AND (ReferenzMachineId = {0})", SF.SqlStrings.ToSqlString(mdeSollBeleg.MachineID))
                    lWhere.AppendFormat(" AND (ReferenzSessionId = {0})", mdeSollBeleg.SessionId)
                    lWhere.AppendFormat(" AND (ReferenzMdeBelId = {0})", mdeSollBeleg.MdeBelID)
                End If
            End If

            ' Active, archived and historical MDE documents are searched together. UNION removes
            ' duplicates, and the highest ELBELOR document number wins.
            lSqlStr = New System.Text.StringBuilder
            lSqlStr.AppendFormat(" SELECT BelIdELBELOR FROM {0} WITH(READUNCOMMITTED) WHERE {1}", "abaMdeBelege", lWhere.ToString)
            lSqlStr.Append(" UNION ")
            lSqlStr.AppendFormat(" SELECT BelIdELBELOR FROM {0} WITH(READUNCOMMITTED) WHERE {1}", "abaMdeArchivBelege", lWhere.ToString)
            lSqlStr.Append(" UNION ")
            lSqlStr.AppendFormat(" SELECT BelIdELBELOR FROM {0} WITH(READUNCOMMITTED) WHERE {1}", "abaMdeHistorieBelege", lWhere.ToString)
            lSqlStr.Append(" ORDER BY BelIdELBELOR DESC")

            rs = man.MainDevice.GenericConnection.OpenRecordset(lSqlStr.ToString, True)
            If Not (rs.BOF Or rs.EOF) Then
                lBelId = ConversionHelper.ToInt32(rs("BelIdELBELOR"))
            End If

        Catch
            Throw

        Finally
            ToolsErrors.DisposeRecordset(rs)
        End Try

        If lBelId = 0 Then
            Return 0
        End If

        ' lWhere is cleared and reused as the filter for the target-document check.
        lWhere.Remove(0, lWhere.Length)
        lWhere.AppendFormat(" Mandant = {0} AND BelId = {1}", man.Id, lBelId)

        ' The ID is returned only if the document still exists in the ELBELOR table that matches the
        ' type. Otherwise the result is 0. Other document types always give 0.
        If MdeBelegarten.MdeBelegartIstEK(man, mdeBelegArt) Then
            ' Example: the newest target ID read is 42 and the type is EK. If KHKEKBelege still
            ' has BelID 42 for the mandant, 42 is returned; if it was deleted, 0 is returned.
            If man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "KHKEKBelege", lWhere.ToString) Then
                Return lBelId
            End If

        ElseIf MdeBelegarten.MdeBelegartIstVK(man, mdeBelegArt) Then
            If man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "KHKVKBelege", lWhere.ToString) Then
                Return lBelId
            End If
        Else
            ' keine anderen Belegarten
        End If

        Return 0
    End Function


    ''' <summary>
    ''' Setzt das Datum der automatischen Verarbeitung
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="verursacher">Verursacher</param>
    ''' <param name="datum">Datum</param>
    ''' <remarks></remarks>
    Public Sub SetDatumAutomatischeVerarbeitung(ByVal man As Mandant, ByVal verursacher As String, ByVal datum As DateTime)
        ' Write counterpart of GetDatumAutomatischeVerarbeitung, passing the arguments straight to
        ' the integration helper.
        belnetor.OfficeLine.Integration.BasicFunctions.SetDatumAutomatischeVerarbeitung(man, verursacher, datum)
    End Sub

    ''' <summary>
    ''' Replaces versandeinheit-placeholders in the given string
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="expression">inputstring</param>
    ''' <returns>replaced string</returns>
    ''' <remarks></remarks>
    Public Shared Function MdeReplaceBezVersandeinheit(ByVal man As Mandant, ByVal expression As String) As String
        ' An optional component may replace the placeholders. If its static method returns a
        ' non-Nothing value, that value is used as the whole result and the defaults below are not
        ' applied. Exceptions raised by the call are rethrown. A Nothing expression throws on the
        ' first Replace.
        Dim rvbProgId As String = "belnetor.OfficeLine.Wawi.RENROZO.Basic, belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions"
        Try
            ''do interop
            Dim obj As Object
            obj = ObjectFactory.ExecuteStaticMethod(rvbProgId, "ReplaceBezRueckverfolgbarkeitPlatzhalter", man, expression)
            If (obj IsNot Nothing) Then
                Return ConversionHelper.ToString(obj)
            End If

            'do default  
            expression = expression.Replace(_replace_VERSANDEINHEIT_EINZAHL_LANG, My.Resources.DefaultPaletteLang)  '$PaletteLang$
            ' Each token is replaced with a fixed resource default. Tokens that are not present
            ' leave the string unchanged.
            expression = expression.Replace(_replace_VERSANDEINHEIT_EINZAHL_KURZ, My.Resources.DefaultPaletteKurz)   '$PaletteKurz$

            expression = expression.Replace(_replace_VERSANDEINHEIT_MEHRZAHL_LANG, My.Resources.DefaultPalettenLang)    '$PalettenLang$
            expression = expression.Replace(_replace_VERSANDEINHEIT_MEHRZAHL_KURZ, My.Resources.DefaultPalettenKurz)    '$PalettenKurz$

            expression = expression.Replace(_replace_MISCHPALETTE_EINZAHL, My.Resources.DefaultMischPaletteKurz)   '$Mischpalette$
            expression = expression.Replace(_replace_MISCHPALETTE_MEHRZAHL, My.Resources.DefaultMischPaletteLang)   '$Mischpaletten$


            Return expression

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Transaktion abschliessen
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="errors">Fehlerobjekt</param>
    ''' <returns>Success: True
    '''   Gibt True zurück, falls die Transaktion erfolgreich abgeschlossen wurde. 
    '''   Falls ein Fehler aufgetreten ist, wird False als Rückgabewert erzeugt.
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function TryCommitTrans(ByVal man As Mandant, ByVal errors As ApplicationStateInfo) As Boolean
        Try
            ' Commits the main transaction. On failure the VB Err number, or 5400 when it is 0,
            ' goes into errors, the transaction is rolled back and False is returned. If errors is
            ' passed as Nothing, a local object is used and the message is lost to the caller.
            TryCommitTrans = False

            If errors Is Nothing Then errors = New ApplicationStateInfo

            Debug.Print("Transaktion abschliessen...")

            Try
                ' Err is filled when the Catch runs, which is why the handler below reads Err
                ' instead of an exception variable.
                man.MainDevice.GenericConnection.CommitTransaction()
            Catch

                Dim msg As String = Err.Description
                Dim errNumber As Integer = Err.Number
                Err.Clear()
                ' A non-zero Err.Number counts as True here, so it is used as the error code, and
                ' 0 falls back to 5400.
                If (errNumber) Then
                    errors.AppendError(errNumber, msg)
                Else
                    errors.AppendError(5400, msg)
                End If

                Debug.Print("COMMIT TRANSACTION-Anweisung fehlgeschlagen: " & msg)
                Debug.Print("Transaktion wird zurückgerollt (Rollback).")

                ' Rollback bei Datenbankfehler
                man.MainDevice.GenericConnection.RollbackTransaction()
                Return False
            End Try

            Return True
        Catch
            Throw
        End Try
    End Function

#Region "Farbregelung"

    ''' <summary>
    ''' GetSollBelegFarbe Farbe für Belegansicht oder Belegliste
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="mdeBeleg">MD-Beleg</param>
    ''' <returns>Int: 0 wenn keine Farbe oder Farbwert der Farbdefinition</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSollBelegFarbe(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg) As Integer

        Dim sqlCmd As String
        Dim rs As IGenericRecordset = Nothing
        Dim doubleValBeleg As Decimal = 0
        Dim doubleValFarbe As Decimal = 0
        Dim dateTimeValBeleg As DateTime = DateTime.MinValue
        Dim dateTimeValFarbe As DateTime = DateTime.MinValue
        Dim stringValBeleg As String = String.Empty
        Dim stringValFarbe As String = String.Empty
        Dim rsMdeBeleg As IGenericReader = Nothing

        Try
            'Lesen Mde-Beleg
            rsMdeBeleg = man.MainDevice.GenericConnection.ExecuteReader(SqlMdeBeleg.MdeBelegSelect(man, mdeBeleg.MachineID, mdeBeleg.SessionId, mdeBeleg.MdeBelID, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, mdeBeleg.AenderungsNummer))
            If rsMdeBeleg.Read Then
            Else
                ToolsErrors.DisposeReader(rsMdeBeleg)
                Throw New OfficeLineException(My.Resources.ErrMdeBelegNotFound)
            End If

            ' There is no ORDER BY, so rules are checked in the order the database returns them,
            ' and the first rule whose condition holds supplies the colour.
            sqlCmd = String.Format("SELECT Eigenschaft, Bedingung, Wert, Type, FarbeId FROM abaMdeFarbenSollBelege WHERE Mandant = {0} and ObjectName = 'abaMdeBelege'", man.Id)
            rs = man.MainDevice.GenericConnection.OpenRecordset(sqlCmd, True)

            While Not rs.EOF
                ' Type chooses the conversion of both sides: 1 Boolean, 3 and 5 Decimal, 4 Int32,
                ' all compared as Decimal; 8 DateTime; 10 and any other value as strings. Only the
                ' variables for the chosen kind are updated for a rule.
                Select Case ConversionHelper.ToInt16(rs("Type"))
                    Case 1
                        ' CDec of a Boolean gives -1 for True and 0 for False, so a Boolean rule
                        ' with value True and condition 'equal' matches when the document column
                        ' is True.
                        doubleValBeleg = CDec(ConversionHelper.ToBoolean(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft")))))
                        doubleValFarbe = CDec(ConversionHelper.ToBoolean(rs("Wert")))

                    Case 3  'currency
                        doubleValBeleg = ConversionHelper.ToDecimal(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft"))))
                        doubleValFarbe = ConversionHelper.ToDecimal(rs("Wert"))

                    Case 4  ' long
                        doubleValBeleg = CDec(ConversionHelper.ToInt32(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft")))))
                        doubleValFarbe = CDec(ConversionHelper.ToInt32(rs("Wert")))

                    Case 5  ' double
                        doubleValBeleg = ConversionHelper.ToDecimal(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft"))))
                        doubleValFarbe = ConversionHelper.ToDecimal(rs("Wert"))

                    Case 8 'date
                        dateTimeValBeleg = ConversionHelper.ToDateTime(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft"))))
                        dateTimeValFarbe = ConversionHelper.ToDateTime(rs("Wert"))

                    Case 10 'string
                        stringValBeleg = ConversionHelper.ToString(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft"))))
                        stringValFarbe = ConversionHelper.ToString(rs("Wert"))

                    Case Else
                        stringValBeleg = ConversionHelper.ToString(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft"))))
                        stringValFarbe = ConversionHelper.ToString(rs("Wert"))
                End Select

                ' Conditions 1 to 4 compare the document value with the rule value. Any other
                ' Bedingung never matches, and the loop moves on to the next rule.
                Select Case ConversionHelper.ToInt16(rs("Type"))
                    Case 1, 3, 4, 5 'boolean, currency, long, double
                        Select Case ConversionHelper.ToInt16(rs("Bedingung"))
                            Case 1 'groesser
                                If doubleValBeleg > doubleValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If

                            Case 2 'kleiner
                                If doubleValBeleg < doubleValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If

                            Case 3 'gleich
                                If doubleValBeleg = doubleValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If

                            Case 4 'ungleich
                                If doubleValBeleg <> doubleValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If
                        End Select

                    Case 8 'date
                        Select Case ConversionHelper.ToInt16(rs("Bedingung"))
                            Case 1 'groesser
                                If dateTimeValBeleg > dateTimeValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If

                            Case 2 'kleiner
                                If dateTimeValBeleg < dateTimeValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If

                            Case 3 'gleich
                                If dateTimeValBeleg = dateTimeValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If

                            Case 4 'ungleich
                                If dateTimeValBeleg <> dateTimeValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If
                        End Select

                    Case Else  'text                        
                        Select Case ConversionHelper.ToInt16(rs("Bedingung"))
                            Case 1 'groesser
                                If stringValBeleg > stringValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If

                            Case 2 'kleiner
                                If stringValBeleg < stringValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If

                            Case 3 'gleich
                                If stringValBeleg = stringValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If

                            Case 4 'ungleich
                                If stringValBeleg <> stringValFarbe Then
                                    Return ConversionHelper.ToInt32(rs("FarbeId"))
                                End If
                        End Select
                End Select

                rs.MoveNext()
            End While

            ' Reaching this point means no rule matched, and 0 stands for no colour.
            Return 0

        Catch ex As Exception
            ' Any exception, including a missing document or a column name unknown to the reader,
            ' is logged to the document's Errors and treated as no colour.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, mdeBeleg.Errors)
            Return 0

        Finally
            If (rsMdeBeleg IsNot Nothing) Then
                ToolsErrors.DisposeReader(rsMdeBeleg)
            End If
            If Not rs Is Nothing Then
                rs.Close()
                rs.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' GetSollBelegFarbeHex Farbe für Belegansicht oder Belegliste
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="mdeBeleg">MD-Beleg</param>
    ''' <returns>Leer wenn keine Farbe, sonst Farbwert der Farbdefinition als Hex</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSollBelegFarbeHex(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg) As String

        Dim sqlCmd As String
        Dim rs As IGenericRecordset = Nothing
        Dim doubleValBeleg As Decimal = 0
        Dim doubleValFarbe As Decimal = 0
        Dim dateTimeValBeleg As DateTime = DateTime.MinValue
        Dim dateTimeValFarbe As DateTime = DateTime.MinValue
        Dim stringValBeleg As String = String.Empty
        Dim stringValFarbe As String = String.Empty
        Dim rsMdeBeleg As IGenericReader = Nothing

        Try
            'Lesen Mde-Beleg
            rsMdeBeleg = man.MainDevice.GenericConnection.ExecuteReader(SqlMdeBeleg.MdeBelegSelect(man, mdeBeleg.MachineID, mdeBeleg.SessionId, mdeBeleg.MdeBelID, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, mdeBeleg.AenderungsNummer))
            If rsMdeBeleg.Read Then
            Else
                ToolsErrors.DisposeReader(rsMdeBeleg)
                Throw New OfficeLineException(My.Resources.ErrMdeBelegNotFound)
            End If

            sqlCmd = String.Format("SELECT Eigenschaft, Bedingung, Wert, Type, FarbeIdHex FROM abaMdeFarbenSollBelege WHERE Mandant = {0} and ObjectName = 'abaMdeBelege'", man.Id)
            rs = man.MainDevice.GenericConnection.OpenRecordset(sqlCmd, True)

            While Not rs.EOF
                Select Case ConversionHelper.ToInt16(rs("Type"))
                    Case 1
                        doubleValBeleg = CDec(ConversionHelper.ToBoolean(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft")))))
                        doubleValFarbe = CDec(ConversionHelper.ToBoolean(rs("Wert")))

                    Case 3  'currency
                        doubleValBeleg = ConversionHelper.ToDecimal(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft"))))
                        doubleValFarbe = ConversionHelper.ToDecimal(rs("Wert"))

                    Case 4  ' long
                        doubleValBeleg = CDec(ConversionHelper.ToInt32(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft")))))
                        doubleValFarbe = CDec(ConversionHelper.ToInt32(rs("Wert")))

                    Case 5  ' double
                        doubleValBeleg = ConversionHelper.ToDecimal(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft"))))
                        doubleValFarbe = ConversionHelper.ToDecimal(rs("Wert"))

                    Case 8 'date
                        ' Unlike GetSollBelegFarbe, date rules here compare only the date part.
                        ' For example, a time stamp during the afternoon of the rule's day counts
                        ' as equal and is not greater.
                        dateTimeValBeleg = ConversionHelper.ToDateTime(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft")))).Date
                        dateTimeValFarbe = ConversionHelper.ToDateTime(rs("Wert")).Date

                    Case 10 'string
                        stringValBeleg = ConversionHelper.ToString(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft"))))
                        stringValFarbe = ConversionHelper.ToString(rs("Wert"))

                    Case Else
                        stringValBeleg = ConversionHelper.ToString(rsMdeBeleg.GetValue(ConversionHelper.ToString(rs("Eigenschaft"))))
                        stringValFarbe = ConversionHelper.ToString(rs("Wert"))

                End Select

                Select Case ConversionHelper.ToInt16(rs("Type"))
                    Case 1, 3, 4, 5 'boolean, currency, long, double
                        Select Case ConversionHelper.ToInt16(rs("Bedingung"))
                            Case 1 'groesser
                                If doubleValBeleg > doubleValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If

                            Case 2 'kleiner
                                If doubleValBeleg < doubleValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If

                            Case 3 'gleich
                                If doubleValBeleg = doubleValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If

                            Case 4 'ungleich
                                If doubleValBeleg <> doubleValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If
                        End Select

                    Case 8 'date
                        Select Case ConversionHelper.ToInt16(rs("Bedingung"))
                            Case 1 'groesser
                                If dateTimeValBeleg > dateTimeValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If

                            Case 2 'kleiner
                                If dateTimeValBeleg < dateTimeValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If

                            Case 3 'gleich
                                If dateTimeValBeleg = dateTimeValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If

                            Case 4 'ungleich
                                If dateTimeValBeleg <> dateTimeValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If
                        End Select

                    Case Else  'text                        
                        Select Case ConversionHelper.ToInt16(rs("Bedingung"))
                            Case 1 'groesser
                                If stringValBeleg > stringValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If

                            Case 2 'kleiner
                                If stringValBeleg < stringValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If

                            Case 3 'gleich
                                If stringValBeleg = stringValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If

                            Case 4 'ungleich
                                If stringValBeleg <> stringValFarbe Then
                                    Return ConversionHelper.ToString(rs("FarbeIdHex"))
                                End If
                        End Select
                End Select

                rs.MoveNext()
            End While

            Return ""

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, mdeBeleg.Errors)
            Return ""

        Finally
            If (rsMdeBeleg IsNot Nothing) Then
                ToolsErrors.DisposeReader(rsMdeBeleg)
            End If
            If Not rs Is Nothing Then
                rs.Close()
                rs.Dispose()
            End If
        End Try

    End Function


    Public Shared Function GetMdeFarbeID(ByVal man As Mandant, ByVal index As Short) As Integer
        Dim lc As Short

        Dim rs As IGenericRecordset
        Dim sqlCmd As String

        ' Returns the FarbeId at the 1-based position index in ascending FarbeId order. With ids
        ' 3, 7 and 9, index 2 gives 7. An index of 1 or less takes the first row, and an empty
        ' table returns the default 0.
        sqlCmd = "SELECT FarbeId FROM abaMdeFarben ORDER BY FarbeId"
        rs = man.MainDevice.GenericConnection.OpenRecordset(sqlCmd)

        If Not rs.BOF And Not rs.EOF Then

            ' The loop moves the cursor index-1 times. The EOF test stops further moves once the
            ' end is reached.
            For lc = 1 To index - 1
                If Not rs.EOF Then
                    rs.MoveNext()
                End If
            Next
            GetMdeFarbeID = rs.GetInt32("FarbeId")
        End If

        rs.Close()
        rs = Nothing

    End Function


    ''' <summary>
    ''' Same positional lookup as GetMdeFarbeID but returns FarbeIdHex. An empty table returns
    ''' Nothing, the default for a String function.
    ''' </summary>
    Public Shared Function GetMdeFarbeIDHex(ByVal man As Mandant, ByVal index As Short) As String
        Dim lc As Short

        Dim rs As IGenericRecordset
        Dim sqlCmd As String

        sqlCmd = "SELECT FarbeIdHex FROM abaMdeFarben ORDER BY FarbeId"
        rs = man.MainDevice.GenericConnection.OpenRecordset(sqlCmd)

        If Not rs.BOF And Not rs.EOF Then

            For lc = 1 To index - 1
                If Not rs.EOF Then
                    rs.MoveNext()
                End If
            Next
            GetMdeFarbeIDHex = rs.GetString("FarbeIdHex")
        End If

        rs.Close()
        rs = Nothing

    End Function

#End Region

    ''' <summary>
    ''' Reads the article's USER_PickPlatzID with default 0. Lookup exceptions are swallowed, so
    ''' both a missing article and a failed lookup return 0.
    ''' </summary>
    Public Shared Function GetArtikelPickPlatzID(ByVal man As Mandant, ByVal artikel As String) As Integer
        Dim pickplatzID As Integer = 0

        Try
            pickplatzID = man.MainDevice.GenericConnection.Lookup.GetInt32("USER_PickPlatzID", "ELBELORArtikel", "Artikelnummer=" & SF.SqlStrings.ToSqlString(artikel) & " AND Mandant=" & man.Id, 0)
        Catch ex As Exception
        End Try

        Return pickplatzID
    End Function

    Public Shared Function CountMdeFarben(ByVal man As Mandant) As Integer
        ' The row count is the upper end of the index range that GetMdeFarbeID and
        ' GetMdeFarbeIDHex can step through.
        Return man.MainDevice.GenericConnection.Lookup.RowCount("abaMdeFarben")
    End Function

    Public Shared Function IstFertigungsartikel(ByVal man As Mandant, ByVal artikel As String) As Boolean
        ' An empty or Nothing article returns False without a query. Otherwise
        ' IstFertigungsartikel is read with default False.
        If artikel = "" Then Exit Function

        IstFertigungsartikel = man.MainDevice.GenericConnection.Lookup.GetBoolean("IstFertigungsartikel", "ELBELORArtikel", "Artikelnummer=" & SF.SqlStrings.ToSqlString(artikel) & " AND Mandant=" & man.Id, False)
    End Function

    Public Shared Function IstUnterbaugruppe(ByVal man As Mandant, ByVal artikel As String) As Boolean
        If artikel = "" Then Exit Function

        Return man.MainDevice.GenericConnection.Lookup.GetBoolean("IstUnterbaugruppe", "ELBELORArtikel", "Artikelnummer=" & SF.SqlStrings.ToSqlString(artikel) & " AND Mandant=" & man.Id, False)
    End Function

    ''' <summary>
    ''' Prüft ob ein Artikel für den angegebenen MDE-Beleg freigeschaltet ist
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="artikelnummer">Artikelnummer des zu prüfenden Artikels</param>
    ''' <param name="auspraegungId">Ausprägung des zu prüfenden Artikels</param>
    ''' <param name="mdeBelegkennzeichen">Belegkennzeichen des zu prüfenden MDE-Belegs</param>
    ''' <returns>Gibt True zurück, falls Freigabe ok; False, wenn keine Freigabe erfolgen darf</returns>
    ''' <remarks>Erweiterung MDES-170 für Erfassungskompatibilität auf Artikel-Merkmalsebene.</remarks>
    Public Shared Function ArtikelMitMdeFreigabe(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal mdeBelegkennzeichen As String) As Boolean
        Dim mdeBelegartHelper As New MdeBelegArtHelper

        Dim artikelData As belnetor.Shared.Data.ArtikelItem
        ' The article data is loaded on the mandant's real connection and current transaction,
        ' together with its variants via the True argument.
        artikelData = belnetor.Shared.Data.ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikelnummer, True)
        ' True only when the helper returns Freigeben for this article, variant and MDE document
        ' type. Every other mode counts as not released.
        Return (mdeBelegartHelper.FreigabeModusArtikel(artikelData, auspraegungId, MdeBelegarten.MdeBelegArt(man, mdeBelegkennzeichen)) = MdeEnum.MdeFreigabeModusArtikel.Freigeben)
    End Function

    Public Shared Function GetArtikelHauptlagerplatz(ByVal man As Mandant, ByVal artikel As String) As Integer
        ' Returns the article's main PlatzID, or 0 when the article is missing.
        Return man.MainDevice.GenericConnection.Lookup.GetInt32("PlatzID", "ELBELORArtikel", "Artikelnummer=" & SF.SqlStrings.ToSqlString(artikel) & " AND Mandant=" & man.Id, 0)
    End Function

    ''' <summary>
    ''' Picks one storage place of an active storage location for the mandant. excludeSperrlager
    ''' also drops blocked locations and blocked places. The result is 0 when no place qualifies.
    ''' </summary>
    Public Shared Function GetLagerplatz(ByVal man As Mandant, ByVal excludeSperrlager As Boolean) As Integer
        Dim sqlCmd As New Text.StringBuilder
        sqlCmd.Append("SELECT TOP (1) lp.PlatzID FROM ELBELORLagerplaetze lp")
        sqlCmd.Append(" INNER JOIN ELBELORLagerorte lo " &
                         " ON lo.Mandant = lp.Mandant AND lo.Lagerkennung = lp.Lagerkennung")
        sqlCmd.Append(" WHERE lp.Mandant = @Mandant AND lo.Aktiv = -1")
        If excludeSperrlager Then
            sqlCmd.Append(" AND lo.IstSperrlager = 0 AND lp.IstGesperrt = 0")
        End If
        ' Places in location-managed storages come first, then lower Dimensionsebene, then
        ' Lagerkennung in alphabetical order.
        sqlCmd.Append(" ORDER BY lo.IstPlatzverwaltet DESC, lp.Dimensionsebene, lp.Lagerkennung")

        Dim cmd As IGenericCommand
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCmd.ToString)
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        Using reader As IGenericReader = cmd.ExecuteReader()
            If reader.Read Then
                Return reader.GetInt32("PlatzID")
            End If
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Sets or clears the package flags on material positions of the production orders that follow
    ''' faBelId. First every affected order is locked. If any lock fails, nothing is updated, error
    ''' 5405 lists the blocked order IDs and False is returned. All locks that were granted are
    ''' released afterwards, on success and on failure.
    ''' </summary>
    Public Shared Function PpsBelegSetPackstueck(ByVal man As Mandant, ByVal faBelId As Integer, ByVal istPackstueck As Boolean, ByRef errors As ApplicationStateInfo) As Boolean
        Dim sem As Renlarex.Core.MultiUser.Semaphore = Nothing
        Dim sJobID As String
        Dim sNAJobID As String
        Dim semList As Collection

        Try
            If (errors Is Nothing) Then
                errors = New ApplicationStateInfo
            End If

            Dim bNAFehler As Boolean = False

            semList = New Collection
            sJobID = ""
            sNAJobID = ""

            Dim sql As New Text.StringBuilder
            sql.AppendFormat("(Mandant = {0})", man.Id)
            sql.AppendFormat("  AND (BelIDNachfolger = {0})", faBelId)
            sql.AppendFormat("  AND (RessourceTyp = {0})", SF.SqlStrings.ToSqlString("MA"))
            ' Only material positions (RessourceTyp 'MA') are included. Materialteileart 'IT' is
            ' excluded, and NULL is kept by the explicit IS NULL test.
            sql.Append("  AND ((Materialteileart<>'IT') OR (Materialteileart IS NULL))")
            ' Setting selects positions not yet flagged. Clearing selects positions where both
            ' flags are -1, because both columns are reset together.
            If istPackstueck Then
                sql.AppendFormat("  AND (ISNULL( {0}, 0) = 0)", "USER_IstPackstueck")
            Else
                sql.AppendFormat("  AND (ISNULL( {0}, 0) = -1)", "USER_IstPackstueck")
                sql.AppendFormat("  AND (ISNULL( {0}, 0) = -1)", "USER_IstPackstueckMdeFreigabe")
            End If

            Dim sqlFAIds As New Text.StringBuilder
            sqlFAIds.AppendFormat("SELECT BelID, {0}", "USER_IstPackstueckMdeFreigabe")
            sqlFAIds.AppendFormat(" FROM ELBELORPpsFaBelegePositionen WHERE {0}", sql.ToString)

            Dim rsFAIds As IGenericRecordset
            rsFAIds = man.MainDevice.GenericConnection.OpenRecordset(sqlFAIds.ToString)
            Dim faID As Integer
            While (Not rsFAIds.EOF)
                faID = ConversionHelper.ToInt32(rsFAIds("BelID"))

                'Semaphore Fertigungsauftrag sperren 
                sem = (man.MultiUserServiceMain.AquireSemaphore("Fertigungsauftrag", faID, CType(1, Renlarex.Core.MultiUser.SemaphoreLockMode)))

                ' A failed lock is disposed straight away and its order ID is added to the list
                ' for the error message.
                If sem.Failed Then
                    sem.Dispose()

                    If Len(sNAJobID) > 0 Then
                        sNAJobID = sNAJobID & ", "
                    End If
                    sNAJobID = sNAJobID & faID
                Else
                    semList.Add(sem)
                End If

                sem = Nothing

                If Len(sJobID) > 0 Then
                    sJobID = sJobID & ", "
                End If
                sJobID = sJobID & faID
                rsFAIds.MoveNext()
            End While
            rsFAIds.Close()
            rsFAIds = Nothing

            ' Example: if orders 12 and 15 are held elsewhere, the message receives
            ' 'Fertigungsauftrag 12, 15' and the update below is skipped.
            If Len(sNAJobID) > 0 Then
                bNAFehler = True
                Dim sMessage As String = String.Format(My.Resources.X0DurchAndereArbeitsstationGesperrt, "Fertigungsauftrag " & sNAJobID)
                errors.AppendError(5405, sMessage)
            End If

            If bNAFehler = False Then
                sql = New Text.StringBuilder
                sql.AppendFormat("(Mandant = {0})", man.Id)
                sql.AppendFormat("  AND (BelIDNachfolger = {0})", faBelId)
                sql.AppendFormat("  AND (RessourceTyp = {0})", SF.SqlStrings.ToSqlString("MA"))
                sql.Append("  AND ((Materialteileart<>'IT') OR (Materialteileart IS NULL))")

                If istPackstueck Then
                    sql.AppendFormat("  AND (ISNULL( {0}, 0) = 0)", "USER_IstPackstueck")
                    sqlFAIds = New Text.StringBuilder
                    sqlFAIds.Append("UPDATE ELBELORPpsFaBelegePositionen")
                    sqlFAIds.AppendFormat(" SET {0} = -1", "USER_IstPackstueck")
                    sqlFAIds.AppendFormat(" , {0} = -1", "USER_IstPackstueckMdeFreigabe")
                    sqlFAIds.AppendFormat(" FROM ELBELORPpsFaBelegePositionen WHERE {0}", sql.ToString)
                Else
                    sql.AppendFormat("  AND (ISNULL( {0}, 0) <> 0)", "USER_IstPackstueck")
                    sql.AppendFormat("  AND (ISNULL( {0}, 0) <> 0)", "USER_IstPackstueckMdeFreigabe")
                    sqlFAIds = New Text.StringBuilder
                    sqlFAIds.Append("UPDATE ELBELORPpsFaBelegePositionen")
                    sqlFAIds.AppendFormat(" SET {0} = 0", "USER_IstPackstueck")
                    sqlFAIds.AppendFormat(" , {0} = 0", "USER_IstPackstueckMdeFreigabe")
                    sqlFAIds.AppendFormat(" FROM ELBELORPpsFaBelegePositionen WHERE {0}", sql.ToString)
                End If

                ' The UPDATE applies the filter again instead of using the list of locked IDs, and
                ' one statement changes all matching positions.
                man.MainDevice.GenericConnection.ExecuteNonQuery(sqlFAIds.ToString)
            End If

            ' Releases every granted lock, whether or not the update ran.
            For Each sem In semList
                If (Not sem Is Nothing) Then
                    sem.Dispose()
                    sem = Nothing
                End If
            Next sem
            semList.Clear()
            semList = Nothing

            Return (Not bNAFehler)

        Catch ex As Exception
            If semList IsNot Nothing Then
                For Each heldSem As Renlarex.Core.MultiUser.Semaphore In semList
                    ToolsErrors.DisposeSemaphore(heldSem)
                Next
            End If
            belnetor.OfficeLine.Integration.Tools.LogError(ex, errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the credit-limit check for the customer fails for the target sales
    ''' document type. An empty type, an unknown type, or a type whose GleichgewichtsStatistik does
    ''' not affect the customer balance returns False.
    ''' </summary>
    Public Shared Function KundenKreditSperre(ByVal man As Mandant, ByVal beleg As Beleg, ByVal zielBelegart As String) As Boolean
        Dim gleichgewichtsStatistik As Short
        Dim kreditLimit As Decimal
        Dim kreditVerbrauch As Decimal
        Dim errMsg As String = String.Empty

        ' An empty target type exits with the default False before anything is loaded.
        If Info.IsNullOrEmpty(zielBelegart) Then Exit Function

        Dim kunde As String = beleg.A0Konto
        Dim ausstehend As Decimal = 0
        Dim wkz As String = beleg.Wkz

        Dim bart As Renlarex.OfficeLine.Wawi.BelegBasic.Belegart
        Dim rs As Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten

        Try
            If Info.IsNullOrEmpty(zielBelegart) Then
                KundenKreditSperre = False
                Exit Function
            End If
        Catch ex As Exception
        End Try

        'Belegart laden
        Try
            rs = New Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten
            bart = rs.Belegart(man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf, zielBelegart)

            If bart Is Nothing Then
                rs = Nothing
                KundenKreditSperre = False
                Exit Function
            End If

            If Info.IsNullOrEmpty(bart.Kennzeichen) Then
                rs = Nothing
                bart = Nothing
                KundenKreditSperre = False
                Exit Function
            End If

        Catch ex As Exception
            KundenKreditSperre = False
            Exit Function
        End Try

        gleichgewichtsStatistik = bart.GleichgewichtsStatistik

        rs = Nothing
        bart = Nothing

        ' GleichgewichtsStatistik is tested bit by bit. Negative values skip the check, and
        ' positive values with neither bit 1 nor bit 2 also skip it. For example, 4 skips, while 6
        ' and 0 go on to the credit check.
        If gleichgewichtsStatistik < 0 Then
            ' Ausgleich wird nicht berücksichtigt
            Exit Function
        Else
            If gleichgewichtsStatistik > 0 Then
                If ((gleichgewichtsStatistik And 1) = 0 And (gleichgewichtsStatistik And 2) = 0) Then
                    ' Veränderung des kundenbezogenen Ausgleichs wird nicht berücksichtigt
                    KundenKreditSperre = False
                    Exit Function
                End If
            End If
        End If

        ' An empty or Nothing currency on the document falls back to the debtor account's Wkz. The
        ' check then runs for the period of the application date with an outstanding amount of 0,
        ' so only the existing balance counts against the limit.
        If wkz = Nothing Then wkz = man.MainDevice.GenericConnection.Lookup.GetString("Wkz", "ELBELORKontokorrent", "Mandant=" & man.Id & " AND Kto=" & SF.SqlStrings.ToSqlString(kunde) & " AND KtoArt='D'")

        ' Kreditlimit prüfen
        If Not Renlarex.OfficeLine.Wawi.Utilities.CommonTools.CheckKreditlimit(man, kunde, "D", man.PeriodenManager.Perioden.Date2Periode(Integration.BasicFunctions.AppDate), ausstehend, wkz, kreditLimit, kreditVerbrauch, errMsg) Then

            ' Fehler: Kreditlimit wurde überzogen. 
            KundenKreditSperre = True
        Else
            ' nix tun
            KundenKreditSperre = False
        End If

    End Function

    ''' <summary>
    ''' Applies the same GleichgewichtsStatistik gate as KundenKreditSperre, then returns True only
    ''' if the debtor account is flagged IstGesperrt. Every early exit leaves the default False.
    ''' </summary>
    Public Shared Function KundenLiefersperre(ByVal man As Mandant, ByVal kunde As String, ByVal zielBelegart As String) As Boolean

        Dim rs As IGenericRecordset
        Dim sqlString As String
        Dim gleichgewichtungsStatistik As Short
        Dim bart As Renlarex.OfficeLine.Wawi.BelegBasic.Belegart
        Dim belegArt As Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten

        ' Falls Übergabeparameter leer
        If Info.IsNullOrEmpty(zielBelegart) Then Exit Function


        'Belegart laden
        Try
            belegArt = New Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten
            bart = belegArt.Belegart(man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf, zielBelegart)

            If bart Is Nothing Then
                belegArt = Nothing
                KundenLiefersperre = False
                Exit Function
            End If

            If Info.IsNullOrEmpty(bart.Kennzeichen) Then
                belegArt = Nothing
                bart = Nothing
                KundenLiefersperre = False
                Exit Function
            End If
        Catch ex As Exception
            KundenLiefersperre = False
            Exit Function
        End Try

        gleichgewichtungsStatistik = bart.GleichgewichtsStatistik
        belegArt = Nothing
        bart = Nothing

        If gleichgewichtungsStatistik < 0 Then
            Exit Function
        Else
            If gleichgewichtungsStatistik > 0 Then
                If ((gleichgewichtungsStatistik And 1) = 0 And (gleichgewichtungsStatistik And 2) = 0) Then
                    KundenLiefersperre = False
                    Exit Function
                End If
            End If
        End If

        ' Kundenstatus testen
        sqlString = "SELECT IstGesperrt,Matchcode FROM ELBELORKontokorrent "
        sqlString = sqlString & "WHERE Kto=" & SF.SqlStrings.ToSqlString(kunde)
        sqlString = sqlString & " AND Mandant=" & man.Id
        sqlString = sqlString & " AND KtoArt='D'"
        ' Only the first row of the debtor account is evaluated. A missing account leaves the
        ' result False.
        rs = man.MainDevice.GenericConnection.OpenRecordset(sqlString)
        If Not rs.EOF Then
            If ConversionHelper.ToBoolean(rs.GetValue("IstGesperrt")) Then
                KundenLiefersperre = True
            End If
        End If
        rs.Close()
    End Function

    ''' <summary>
    ''' An empty or Nothing article returns False without a query. Otherwise USER_IstPackstueck is
    ''' read with default False.
    ''' </summary>
    Public Shared Function ArtikelIstPackstueck(ByVal man As Mandant, ByVal artikel As String) As Boolean
        If artikel = "" Then Exit Function

        ArtikelIstPackstueck = man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_IstPackstueck", "ELBELORArtikel", "Artikelnummer=" & SF.SqlStrings.ToSqlString(artikel) & " AND Mandant=" & man.Id, False)

    End Function

    ''' <summary>
    ''' Two lookups: the place gives its Lagerkennung, and the storage location with that
    ''' Lagerkennung supplies USER_IstProduktionslager, converted to Boolean.
    ''' </summary>
    Public Shared Function IstProduktionslager(ByVal man As Mandant, ByVal platzID As Integer) As Boolean
        Dim where As String
        Dim lagerkennung As String

        where = String.Format("Mandant = {0} AND PlatzID = {1}", man.Id, platzID)
        lagerkennung = man.MainDevice.GenericConnection.Lookup.GetString("Lagerkennung", "ELBELORLagerplaetze WITH (ReadUnCommitted)", where)

        where = String.Format("Mandant = {0} AND Lagerkennung = {1}", man.Id, SF.SqlStrings.ToSqlString(lagerkennung))
        Return ConversionHelper.ToBoolean(man.MainDevice.GenericConnection.Lookup.GetValue("USER_IstProduktionslager", "ELBELORLagerorte WITH (ReadUnCommitted)", where))
    End Function


    ''' <summary>
    ''' Builds a condition on abaMdeBelege.MdeBelegkennzeichen that is limited to active MDE
    ''' document types. The mode adds flag filters. PPS_ALLE, and any mode without a case, adds
    ''' none, so every active type is included.
    ''' </summary>
    Public Shared Function GetMdeBelegartenClausePps(ByVal FreigabeModusPps As MdeEnum.MDE_BELEGFREIGABE_PPS_MODES) As String
        Dim sql As New System.Text.StringBuilder

        sql.Append("abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten")
        sql.Append(" WHERE (Aktiv = -1) ")

        ' Example: the PPS_TO_KOMM mode yields 'abaMdeBelege.MdeBelegkennzeichen IN (SELECT
        ' Kennzeichen FROM abaMdeBelegarten WHERE (Aktiv = -1)  AND (IstKommissionierung = -1) )'.
        If FreigabeModusPps <> MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_ALLE Then
            Select Case FreigabeModusPps
                Case MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS
                    sql.Append(" AND (IstPPS = -1) AND (IstPpsVerladungVK = 0) AND (IstKommissionierung = 0)")

                Case MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_TO_KOMM
                    sql.Append(" AND (IstKommissionierung = -1)")

                Case MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_TO_LAGER
                    sql.Append(" AND (IstLagerbewegung = -1) AND (IstPPS = 0) AND (IstPpsVerladungVK = 0) AND (IstKommissionierung = 0)")

                Case MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_VERLADUNG_VK
                    sql.Append(" AND (IstPPS = -1) AND (IstPpsVerladungVK = -1)")

                Case MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.MDE_BELEGFREIGABE_PPS_MODE_PPS_TO_EINKAUF
                    sql.Append(" AND (IstEKBeleg = -1)")

            End Select
        End If

        sql.Append(" )")

        Return sql.ToString

    End Function

    ''' <summary>
    ''' Per-instance cache for GetMdeSollBelegPosReferenz, keyed by reference type, document ID and
    ''' position ID. Only found references are stored, and entries stay for the lifetime of the
    ''' instance.
    ''' </summary>
    Private _mdeBelegePosReferenz As New Dictionary(Of String, MdePositionReferenz)

    ''' <summary>
    ''' The cache key does not include clauseAppend or statusAll. A later call for the same
    ''' reference therefore returns the cached reference even when its filters differ.
    ''' </summary>
    Public Function GetMdeSollBelegPosReferenz(ByVal man As Mandant, ByVal clauseAppend As String, ByVal referenzBelId As Integer, referenzBelPosID As Integer, referenzTyp As String, ByVal statusAll As Boolean) As MdePositionReferenz
        Dim cacheKey As String = String.Format("{0}:{1}:{2}", referenzTyp, referenzBelId, referenzBelPosID)
        If _mdeBelegePosReferenz.ContainsKey(cacheKey) Then
            Return _mdeBelegePosReferenz(cacheKey)
        End If

        Dim queryClause As New System.Text.StringBuilder
        queryClause.Append("(abaMdeBelege.Mandant = @Mandant)")
        queryClause.Append("  AND (abaMdeBelege.IstSollbeleg = -1)")
        ' Without statusAll, only Sollbelege that are not in process, not worked on and not yet
        ' processed qualify.
        If Not statusAll Then
            queryClause.Append("  AND ((abaMdeBelege.InBearbeitung IS NULL) OR (abaMdeBelege.InBearbeitung = ''))")
            queryClause.Append("  AND (abaMdeBelege.IstBearbeitet = 0)")
            queryClause.Append("  AND (abaMdeBelege.IstVerarbeitet = 0)")
        End If
        If clauseAppend.ToString.Length > 0 Then
            queryClause.AppendFormat(" AND ({0})", clauseAppend)
        End If

        Dim lWhereBeleg As New System.Text.StringBuilder
        Dim lWherePos As New System.Text.StringBuilder
        lWhereBeleg.Append("(abaMdeBelege.ReferenzTyp = @ReferenzTyp) AND (abaMdeBelege.ReferenzBelID = @ReferenzBelID)")
        lWherePos.Append(" EXISTS(")
        lWherePos.Append(" SELECT 1 FROM abaMdeBelegePositionenReferenz")
        lWherePos.Append(" WHERE (abaMdeBelegePositionenReferenz.Mandant = abaMdeBelege.Mandant) And (abaMdeBelegePositionenReferenz.MachineID = abaMdeBelege.MachineID) And (abaMdeBelegePositionenReferenz.SessionID = abaMdeBelege.SessionID) And (abaMdeBelegePositionenReferenz.MdeBelID = abaMdeBelege.MdeBelID)")
        lWherePos.Append(" AND ((abaMdeBelegePositionenReferenz.ReferenzTyp = @ReferenzTyp) AND (abaMdeBelegePositionenReferenz.ReferenzBelID = @ReferenzBelID)")
        ' With a position ID of 0 or less, the SQL drops the position filter. The in-memory match
        ' below still requires ReferenzBelPosId to equal the passed value, 0 in that case.
        If referenzBelPosID > 0 Then
            lWherePos.Append(" AND (abaMdeBelegePositionenReferenz.ReferenzBelPosID = @ReferenzBelPosID)")
        End If
        lWherePos.Append("  )")
        lWherePos.Append(" )")

        Dim lSqlStr As New System.Text.StringBuilder
        lSqlStr.Append("SELECT TOP 1 MachineID, SessionID, MdeBelID")
        lSqlStr.Append(" FROM abaMdeBelege WITH(ReadUncommitted)")
        lSqlStr.AppendFormat(" Where {0}", queryClause.ToString)
        ' A document qualifies through its header reference or through any of its position
        ' references. The newest MdeBelID wins because of TOP 1.
        lSqlStr.AppendFormat("  And (({0}) Or ({1}))", lWhereBeleg.ToString, lWherePos.ToString)
        lSqlStr.AppendFormat(" ORDER BY MdeBelID DESC")

        Dim dbcmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(lSqlStr.ToString, True)
        dbcmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        dbcmd.AppendInParameter("ReferenzTyp", GetType(String), referenzTyp)
        dbcmd.AppendInParameter("ReferenzBelID", GetType(Integer), referenzBelId)
        If referenzBelPosID > 0 Then
            dbcmd.AppendInParameter("ReferenzBelPosID", GetType(Integer), referenzBelPosID)
        End If

        Using rdr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(dbcmd.DynamicSql)
            While rdr.Read
                Dim mdeBeleg As New MdeBeleg
                mdeBeleg.Initialize(man, BasicFunctions.ManJahr)
                ' The document is loaded in full in standard save mode. If loading fails, the row
                ' is skipped and Nothing is returned.
                If mdeBeleg.Load(rdr.GetString("MachineID"), rdr.GetInt32("SessionID"), rdr.GetInt64("MdeBelID"), MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0) Then
                    ' Only article positions are searched. The first reference with matching type,
                    ' document and position ID is cached and returned.
                    For Each mdePos In mdeBeleg.MdePositionen.Where(Function(x) x.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel)
                        Dim ref As MdePositionReferenz = mdePos.MdePosReferenzen.FirstOrDefault(Function(x) x.ReferenzBelId = referenzBelId And x.ReferenzBelPosId = referenzBelPosID And x.ReferenzTyp = referenzTyp)
                        If ref IsNot Nothing Then
                            _mdeBelegePosReferenz.Add(cacheKey, ref)
                            Return ref
                        End If
                    Next
                End If
            End While
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the target pallet position that came from the given source pallet position. Article
    ''' and variant must match. Then the public members SourceNVE, SourceBelegJahr and SourceStID,
    ''' read by reflection, must match the source pallet's Versandeinheit and Belegjahr and the StID
    ''' of one of its positions. The first match is returned, or Nothing.
    ''' </summary>
    Public Shared Function GetSourcePalettePosFromZielpaletten(ByVal mdePosRefPal As MdePositionRefPal, ByVal zielPaletten As PalettenCollectionBase) As IPalettePosition
        Try
            Dim pp As IPalette
            Dim spp As IPalettePosition

            For Each pp In zielPaletten
                For Each spp In pp.Positionen
                    ' With Or both comparisons are evaluated, and a mismatch in either article or
                    ' variant skips the position.
                    If spp.Artikelnummer <> mdePosRefPal.Parent.Parent.Artikelnummer Or spp.AuspraegungID <> mdePosRefPal.Parent.Parent.AuspraegungID Then
                        Continue For
                    End If

                    Dim srcNVE As String = String.Empty
                    Dim srcBelegJahr As Short = 0
                    Dim srcStID As Integer = 0
                    Dim obj As Object = Nothing

                    Try
                        ' GetPublicValue throws when the member is not found exactly once, so a
                        ' position type without SourceNVE aborts the search instead of being
                        ' skipped. The year and StID are read only when SourceNVE was read.
                        If GetPublicValue(spp, "SourceNVE", obj) Then
                            If obj IsNot Nothing Then srcNVE = obj.ToString()
                            obj = Nothing
                            If GetPublicValue(spp, "SourceBelegJahr", obj) Then
                                If obj IsNot Nothing Then srcBelegJahr = Int16.Parse(obj.ToString())
                            End If
                            obj = Nothing
                            If GetPublicValue(spp, "SourceStID", obj) Then
                                If obj IsNot Nothing Then srcStID = Int32.Parse(obj.ToString())
                            End If
                        End If

                    Catch ex As Exception
                        Throw
                    End Try
                    obj = Nothing

                    ' Versandeinheit is compared through ToString, so a numeric unit is matched
                    ' against its text form.
                    If srcNVE <> mdePosRefPal.Palette.Versandeinheit.ToString() OrElse srcBelegJahr <> mdePosRefPal.Palette.Belegjahr Then
                        Continue For
                    End If

                    Dim posFound As Boolean = False
                    Dim refPos As IPalettePosition
                    For Each refPos In mdePosRefPal.Palette.Positionen
                        ' Only StID is compared here. Article and variant were already matched
                        ' above.
                        If srcStID <> refPos.StID Then
                            Continue For
                        Else
                            posFound = True
                            Exit For
                        End If
                    Next

                    If Not posFound Then
                        Continue For
                    End If

                    Return spp
                Next
            Next
            Return Nothing

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Sets a public instance property or field by name. The value's ToString() is parsed into the
    ''' target's primitive type. Unparsable values are skipped silently, yet True is still returned.
    ''' DBNull, Empty and any other type code throw. A name not found exactly once throws, and
    ''' members that are neither property nor field return False.
    ''' </summary>
    Public Shared Function SetPublicValue(ByVal zielObject As Object, ByVal zielEigenschaft As String, ByVal zielWert As Object) As Boolean
        Try
            Dim zielTyp As System.Type = zielObject.GetType()

            Dim members As Reflection.MemberInfo()
            Dim member As Reflection.MemberInfo
            members = zielTyp.GetMember(zielEigenschaft, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            If members Is Nothing OrElse members.Length = 0 Then
                ' The second lookup uses the default binding, which also finds public static
                ' members.
                members = zielTyp.GetMember(zielEigenschaft)
            End If
            ' Overloaded names, such as several methods with the same name, give more than one
            ' member and therefore go to the exception branch.
            If members IsNot Nothing AndAlso members.Length = 1 Then
                member = members(0)
                Select Case member.MemberType
                    Case Reflection.MemberTypes.Property
                        Dim pi As System.Reflection.PropertyInfo = zielTyp.GetProperty(zielEigenschaft, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                        If pi Is Nothing Then
                            pi = zielTyp.GetProperty(zielEigenschaft)
                        End If
                        If pi IsNot Nothing Then
                            Dim typename As String = pi.PropertyType.Name
                            ' Type.GetTypeCode returns TypeCode.Object for non-primitive types. In
                            ' that case the value is assigned unconverted and must already fit the
                            ' property type.
                            Select Case Type.GetTypeCode(pi.PropertyType)
                                Case TypeCode.Object
                                    pi.SetValue(zielObject, zielWert, Nothing)

                                Case TypeCode.Boolean
                                    Dim converted As Boolean
                                    ' Boolean.TryParse accepts only 'True' or 'False', in any
                                    ' case, so '1' or '-1' leaves the property unchanged.
                                    If Boolean.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.Byte
                                    Dim converted As Byte
                                    If Byte.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.Char
                                    Dim converted As Char
                                    If Char.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.DateTime
                                    Dim converted As DateTime
                                    ' DateTime, Decimal, Double and Single are parsed with the
                                    ' current culture. '1.5' therefore parses as 15 under a German
                                    ' culture, and '1,5' is needed for one and a half.
                                    If DateTime.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.DBNull
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", pi.PropertyType.Name))

                                Case TypeCode.Decimal
                                    Dim converted As Decimal
                                    If Decimal.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.Double
                                    Dim converted As Double
                                    If Double.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.Empty
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", pi.PropertyType.Name))

                                Case TypeCode.Int16
                                    Dim converted As Int16
                                    If Int16.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.Int32
                                    Dim converted As Int32
                                    If Int32.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.Int64
                                    Dim converted As Int64
                                    If Int64.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.SByte
                                    Dim converted As SByte
                                    If SByte.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.Single
                                    Dim converted As Single
                                    If Single.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.String
                                    ' Strings are stored from ToString(), so a Nothing value
                                    ' throws NullReferenceException here and in every parsing
                                    ' case.
                                    pi.SetValue(zielObject, zielWert.ToString(), Nothing)

                                Case TypeCode.UInt16
                                    Dim converted As UInt16
                                    If UInt16.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.UInt32
                                    Dim converted As UInt32
                                    If UInt32.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case TypeCode.UInt64
                                    Dim converted As UInt64
                                    If UInt64.TryParse(zielWert.ToString(), converted) Then
                                        pi.SetValue(zielObject, converted, Nothing)
                                    End If

                                Case Else
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", pi.PropertyType.Name))
                            End Select
                            Return True
                        End If

                    Case Reflection.MemberTypes.Field
                        ' Fields are resolved the same way as properties: public instance first,
                        ' then the default binding.
                        Dim fi As System.Reflection.FieldInfo = zielTyp.GetField(zielEigenschaft, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.SetField)
                        If fi Is Nothing Then
                            fi = zielTyp.GetField(zielEigenschaft, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                        End If
                        If fi Is Nothing Then
                            fi = zielTyp.GetField(zielEigenschaft)
                        End If
                        If fi IsNot Nothing Then
                            Dim typename As String = fi.FieldType.Name
                            Select Case Type.GetTypeCode(fi.FieldType)
                                Case TypeCode.Object
                                    fi.SetValue(zielObject, zielWert)

                                Case TypeCode.Boolean
                                    Dim converted As Boolean
                                    If Boolean.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.Byte
                                    Dim converted As Byte
                                    If Byte.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.Char
                                    Dim converted As Char
                                    If Char.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.DateTime
                                    Dim converted As DateTime
                                    If DateTime.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.DBNull
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", fi.FieldType.Name))

                                Case TypeCode.Decimal
                                    Dim converted As Decimal
                                    If Decimal.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.Double
                                    Dim converted As Double
                                    If Double.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.Empty
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", fi.FieldType.Name))

                                Case TypeCode.Int16
                                    Dim converted As Int16
                                    If Int16.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.Int32
                                    Dim converted As Int32
                                    If Int32.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.Int64
                                    Dim converted As Int64
                                    If Int64.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.SByte
                                    Dim converted As SByte
                                    If SByte.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.Single
                                    Dim converted As Single
                                    If Single.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.String
                                    fi.SetValue(zielObject, zielWert.ToString())

                                Case TypeCode.UInt16
                                    Dim converted As UInt16
                                    If UInt16.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.UInt32
                                    Dim converted As UInt32
                                    If UInt32.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case TypeCode.UInt64
                                    Dim converted As UInt64
                                    If UInt64.TryParse(zielWert.ToString(), converted) Then
                                        fi.SetValue(zielObject, converted)
                                    End If

                                Case Else
                                    Throw New OfficeLineException(String.Format("Datentyp '{0}' wird nicht unterstützt", fi.FieldType.Name))
                            End Select
                            Return True
                        End If

                    Case Else
                        Return False

                End Select

            Else
                ' This exception is rethrown unchanged by the Catch below.
                Throw New OfficeLineException(String.Format("Eigenschaft '{0}' ist für den Typ '{1}' nicht vorhanden.", zielEigenschaft, zielTyp.Name))
            End If
        Catch
            Throw
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Reads a public property or field by name, resolving it like SetPublicValue does. The value
    ''' is returned through zielWert with True. Members that are neither property nor field return
    ''' False and leave zielWert unchanged. A name that matches no member or several members throws.
    ''' </summary>
    Public Shared Function GetPublicValue(ByVal zielObject As Object, ByVal zielEigenschaft As String, ByRef zielWert As Object) As Boolean
        Try
            Dim zielTyp As System.Type = zielObject.GetType()

            Dim members As Reflection.MemberInfo()
            Dim member As Reflection.MemberInfo
            members = zielTyp.GetMember(zielEigenschaft, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            If members Is Nothing OrElse members.Length = 0 Then
                members = zielTyp.GetMember(zielEigenschaft)
            End If
            ' Exactly one member is required. A property with index overloads would give several
            ' and throw.
            If members IsNot Nothing AndAlso members.Length = 1 Then
                member = members(0)
                Select Case member.MemberType
                    Case Reflection.MemberTypes.Property
                        Dim pi As System.Reflection.PropertyInfo = zielTyp.GetProperty(zielEigenschaft, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                        If pi Is Nothing Then
                            pi = zielTyp.GetProperty(zielEigenschaft)
                        End If
                        If pi IsNot Nothing Then
                            Dim typename As String = pi.PropertyType.Name
                            zielWert = pi.GetValue(zielObject, Nothing)
                            Return True
                        End If

                    Case Reflection.MemberTypes.Field
                        Dim fi As System.Reflection.FieldInfo = zielTyp.GetField(zielEigenschaft, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.SetField)
                        If fi Is Nothing Then
                            fi = zielTyp.GetField(zielEigenschaft, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                        End If
                        If fi Is Nothing Then
                            fi = zielTyp.GetField(zielEigenschaft)
                        End If
                        If fi IsNot Nothing Then
                            Dim typename As String = fi.FieldType.Name
                            zielWert = fi.GetValue(zielObject)
                            Return True
                        End If

                    Case Else
                        Return False

                End Select

            Else
                Throw New OfficeLineException(String.Format("Eigenschaft '{0}' ist für den Typ '{1}' nicht vorhanden.", zielEigenschaft, zielTyp.Name))
            End If
        Catch ex As Exception
            Throw
        End Try

        Return False
    End Function


    ''' <summary>
    ''' wandelt eine Liste von Werten in eine gültige SQL-Wertliste um
    ''' </summary>
    ''' <param name="valueList">Wertliste</param>
    ''' <param name="del">Listen-Trennzeichen</param>
    ''' <returns>SQL-Wertliste</returns>
    ''' <remarks></remarks>
    Public Shared Function ValueListToSqlValueList(ByVal valueList As String, ByVal del As String) As String
        Dim lString As String = String.Empty
        Dim iPosAlt As Integer = 0
        Dim iNumParam As Integer = 0

        ' Parse receives the position as Short, so the number of elements is limited to
        ' Short.MaxValue.
        iNumParam = Expression.Count(valueList, del)
        For iPosAlt = 1 To iNumParam
            Dim s As String = String.Empty
            s = Expression.Parse(valueList, CShort(iPosAlt), del)
            ' nach jedem Trennzeichen ein Blank einfügen
            If Len(lString) > 0 Then
                lString &= del & " "
            End If
            lString &= SF.SqlStrings.ToSqlString(s)
        Next iPosAlt
        Return lString
    End Function

    ''' <summary>
    ''' Filters a comma-separated list of document codes down to those that exist in one table and
    ''' returns them joined by ', ' in input order. Both EK and VK without istMde leaves no table,
    ''' so the result is empty.
    ''' </summary>
    Public Shared Function CheckBelegartenClause(ByVal man As Mandant, ByVal filterClause As String, ByVal istEk As Boolean, ByVal istVk As Boolean, ByVal istLager As Boolean, ByVal istPps As Boolean, ByVal istMde As Boolean) As String
        Dim sql As String
        Dim i As Integer
        Dim s As String
        Dim b As Boolean

        Dim ausgabeListe As String = String.Empty
        Dim wertListe As String = String.Empty

        'Zu prüfende DB-Tabelle
        Dim tableName As String = String.Empty

        'Zu prüfende DB-Tabelle ermitteln
        If istVk And Not istEk Then
            ' istMde overrides this choice with abaMDEBelegarten, whatever the EK and VK flags
            ' are.
            tableName = "KHKVKBelegarten"
        ElseIf istEk And Not istVk Then
            tableName = "KHKEKBelegarten"
        End If
        If istMde Then
            tableName = "abaMDEBelegarten"
        End If

        If Info.IsNullOrEmpty(filterClause) Then
            Return ausgabeListe
        End If

        ' Each code is looked up on its own. A code not found, or found only with the wrong flags,
        ' is dropped.
        Dim count As Integer = Expression.Count(filterClause, ",")
        For i = 1 To count
            b = False
            s = Expression.Parse(filterClause, CShort(i), ",")
            Dim whereClause As String = String.Empty
            whereClause = "Kennzeichen = " & SF.SqlStrings.ToSqlString(s)

            If istMde Then
                ' The Xor chain is True when an odd number of the four flags is set. The first set
                ' flag in the order VK, EK, Lager, PPS then picks the extra condition. With an
                ' even number set, only the Kennzeichen filter applies.
                If (istVk Xor istEk Xor istLager Xor istPps) And istVk Then
                    whereClause &= " AND ((istVKBeleg = -1) OR (IstLagerbewegung = -1))"
                ElseIf (istEk Xor istVk Xor istLager Xor istPps) And istEk Then
                    whereClause &= " AND ((istEKBeleg = -1) OR (IstLagerbewegung = -1))"
                ElseIf (istEk Xor istVk Xor istLager Xor istPps) And istLager Then
                    whereClause &= " AND (istLagerbewegung = -1)"
                ElseIf (istEk Xor istVk Xor istLager Xor istPps) And istPps Then
                    whereClause &= " AND (istPps = -1)"
                End If
            End If

            ' wenn Tabelle angegeben wurde
            If Len(tableName) > 0 Then
                ' prüfen, ob Belegkennzeichen in Datenbank vorhanden ist
                b = man.MainDevice.GenericConnection.Lookup.RowExists("Kennzeichen", tableName, whereClause)
                ' Wertliste zusammenbauen
                If b Then
                    ' Example: 'LF, XX, RE' where only LF and RE exist gives 'LF, RE'.
                    If Len(ausgabeListe) > 0 Then
                        ausgabeListe &= ", "
                    End If
                    ausgabeListe &= s
                End If
            End If
        Next i

        ' Wertliste zu SQL-String umbauen
        If Len(ausgabeListe) > 0 Then
            Dim valueClause As String = String.Empty
            wertListe = ValueListToSqlValueList(ausgabeListe, ",")

            If Len(wertListe) > 0 Then
                valueClause = "Kennzeichen IN (" & wertListe & ")"
            End If

            ' SQL-Anweisung generieren
            sql = "SELECT Kennzeichen, Bezeichnung FROM " & tableName
            If Len(valueClause) > 0 Then
                sql &= " WHERE " & valueClause
            End If
            sql &= " ORDER BY AnzeigeIndex"

            ' SQL-Anweisung absetzen
            Try
                Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                    If rs.Read Then
                        Dim bSkip As Integer = 0
                    End If
                End Using

            Catch ex As Exception
                Throw
            End Try
        End If

        Return (ausgabeListe)

    End Function

End Class
