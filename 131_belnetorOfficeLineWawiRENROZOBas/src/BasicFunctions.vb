' Gathers shared helpers for batch, serial-number, pallet, shift and label handling in the
' production and merchandise modules, on top of the inherited Integration base class. Each method
' takes a Mandant and builds its own SQL text or lookup filter. Queries go to man.MainDevice,
' except the label report list, which reads the metadata cache through man.GlobalDevice. Text
' values pass through SqlStrings.ToSqlString, and only EtikttenPartnerPackages uses command
' parameters. No state is kept between calls apart from the constant placeholder tokens and
' default labels, which ReplaceBezRueckverfolgbarkeitPlatzhalter uses.
Option Explicit On

#Region "Imports"

Imports System.Text
Imports System.Windows.Forms
Imports Renlarex.Core
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Extensions
Imports Renlarex.OfficeLine.Pps
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.ControlCenter
Imports _PPS_ = Renlarex.OfficeLine.Pps
Imports Renlarex.OfficeLine.Data.Devices
Imports Renlarex.OfficeLine.Data.Devices.Global
Imports Renlarex.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Wawi.Verleihung

#End Region

Public Class BasicFunctions
    ' the helpers of 011 (LogError, ConvertPropertyValueToSql ...) that callers (173) reach through this class
    Inherits belnetor.OfficeLine.Integration.BasicFunctions

#Region "Declarations"

    'Modulebezeichnung für Errorhandling
    Private Const _modulname As String = "BasicFunctions"

    'Ersetzungen für Versandeinheit und Mischpalette
    Private Const _replace_VERSANDEINHEIT_EINZAHL_LANG As String = "$PaletteLang$"
    ''' <summary>
    ''' Each placeholder token is closed by a trailing $, so a singular token such as $PaletteLang$
    ''' can never be found inside its plural $PalettenLang$, whichever is substituted first.
    ''' </summary>
    Private Const _replace_VERSANDEINHEIT_MEHRZAHL_LANG As String = "$PalettenLang$"
    Private Const _replace_VERSANDEINHEIT_EINZAHL_KURZ As String = "$PaletteKurz$"
    Private Const _replace_VERSANDEINHEIT_MEHRZAHL_KURZ As String = "$PalettenKurz$"
    Private Const _replace_MISCHPALETTE_EINZAHL As String = "$Mischpalette$"
    Private Const _replace_MISCHPALETTE_MEHRZAHL As String = "$Mischpaletten$"
    Private Const _replace_SONDERFREIGABE_KURZ As String = "$SonderfreigabeKurz$"
    Private Const _replace_SONDERFREIGABE_LANG As String = "$SonderfreigabeLang$"
    Private Const _replace_GESPERRT_KURZ As String = "$GesperrtKurz$"
    Private Const _replace_GESPERRT_LANG As String = "$GesperrtLang$"
    Private Const _replace_FREIGEGEBEN_KURZ As String = "$FreigegebenKurz$"
    Private Const _replace_FREIGEGEBEN_LANG As String = "$FreigegebenLang$"
    Private Const _replace_UNGEPRUEFT_KURZ As String = "$UngeprueftKurz$"
    Private Const _replace_UNGEPRUEFT_LANG As String = "$UngeprueftLang$"

    'Default Bez. für im Verleihmandanten Versandeinheit und Mischpalette
    Private Const _default_BEZ_VERSANDEINHEIT_EINZAHL_LANG As String = "Versandeinheit"
    ''' <summary>
    ''' Fallback labels that ReplaceBezRueckverfolgbarkeitPlatzhalter uses when the matching mandant
    ''' property is empty; PaletteGUID2Key also reuses the singular long value as a column name.
    ''' </summary>
    Private Const _default_BEZ_VERSANDEINHEIT_MEHRZAHL_LANG As String = "Versandeinheiten"
    Private Const _default_BEZ_VERSANDEINHEIT_EINZAHL_KURZ As String = "VE"
    Private Const _default_BEZ_VERSANDEINHEIT_MEHRZAHL_KURZ As String = "VEs"
    Private Const _default_BEZ_MISCHPALETTE_EINZAHL As String = "Mischpalette"
    Private Const _default_BEZ_MISCHPALETTE_MEHRZAHL As String = "Mischpaletten"

    'Default Bez. für im Verleihmandanten Freigabestatus
    Private Const _default_BEZ_SONDERFREIGABE_KURZ As String = "S"
    ''' <summary>
    ''' Short forms are single letters and long forms are full words; FreigabeStatusBezeichnung
    ''' reads the same properties but never falls back to these constants.
    ''' </summary>
    Private Const _default_BEZ_SONDERFREIGABE_LANG As String = "Sonderfreigabe"
    Private Const _default_BEZ_GESPERRT_KURZ As String = "G"
    Private Const _default_BEZ_GESPERRT_LANG As String = "Gesperrt"
    Private Const _default_BEZ_FREIGEGEBEN_KURZ As String = "F"
    Private Const _default_BEZ_FREIGEGEBEN_LANG As String = "Freigegeben"
    Private Const _default_BEZ_UNGEPRUEFT_KURZ As String = "U"
    Private Const _default_BEZ_UNGEPRUEFT_LANG As String = "Ungeprüft"

#End Region

#Region "Codes"

    ''' <summary>
    ''' Numbers come from the named stored procedure through GetBelnetorTan. increment is passed on
    ''' unchanged, with a default of 1.
    ''' </summary>
    Public Shared Function GetPalettenTan(ByVal man As Mandant, ByVal key As String, Optional ByVal increment As Integer = 1) As Integer
        ' The Global. prefix makes the namespace path resolve from the root, so the call reaches
        ' the inherited shared GetBelnetorTan and not a name found relative to this class.
        Return Global.belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(man, "dbo.abaGetPalettenTan", key, increment)
    End Function
    ''' <summary>
    ''' Same allocation as GetPalettenTan; only the stored procedure name differs.
    ''' </summary>
    Public Shared Function GetChargenTan(ByVal man As Mandant, ByVal key As String, Optional ByVal increment As Integer = 1) As Integer
        Return Global.belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(man, "dbo.abaGetChargenTan", key, increment)
    End Function
    ''' <summary>
    ''' Same allocation as GetPalettenTan, routed through the serial-number procedure.
    ''' </summary>
    Public Shared Function GetSeriennummernTan(ByVal man As Mandant, ByVal key As String, Optional ByVal increment As Integer = 1) As Integer
        Return Global.belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(man, "dbo.abaGetSeriennummernTan", key, increment)
    End Function

    ''' <summary>
    ''' Das, was vom TAN Destruct Chargen und Seriennummern erzeugt wurde, bekommt eine extra Funktion
    ''' </summary>
    ''' <param name="man">Ein Belnetor-Mandant</param>
    ''' <param name="key">Der Schlüssel der Tabelle dalnoViaTan.</param>
    Public Shared Function GetLastChargenTan(ByVal man As Mandant, ByVal key As String, Optional ByVal defaultValue As Integer = 0) As Integer

        ' Reads the stored Tan value without allocating a new one, so repeated calls give the same
        ' number until one of the Get…Tan functions advances it.
        Dim lSqlString As New StringBuilder

        ' Key is quoted because KEY is a reserved word in T-SQL; without the quotes the filter
        ' would not parse.
        lSqlString.AppendFormat("Mandant = {0} AND ""Key"" = {1}", man.Id, SqlStrings.ToSqlString(key))
        ' defaultValue is passed to the lookup as its fallback, so a key with no row yields 0
        ' unless the caller passes something else.
        Return ConversionHelper.ToInt32(man.MainDevice.Lookup.GetValue("Tan", "dalnoViaTan", lSqlString.ToString, defaultValue))

    End Function

    ''' <summary>
    ''' Das, was vom TAN Destruct Chargen und Seriennummern erzeugt wurde, bekommt eine extra Funktion
    ''' </summary>
    ''' <param name="man">Ein Belnetor-Mandant</param>
    ''' <param name="key">Der Schlüssel der Tabelle abaSeriennummernTan.</param>
    Public Shared Function GetLastSeriennummernTan(ByVal man As Mandant, ByVal key As String, Optional ByVal defaultValue As Integer = 0) As Integer

        ' Reads table abaSeriennummernTan, not the dalnoViaTan table that GetLastChargenTan reads,
        ' although both filters have the same shape.
        Dim lSqlString As New StringBuilder

        lSqlString.AppendFormat("Mandant = {0} AND ""Key"" = {1}", man.Id, SqlStrings.ToSqlString(key))
        Return ConversionHelper.ToInt32(man.MainDevice.Lookup.GetValue("Tan", "abaSeriennummernTan", lSqlString.ToString, defaultValue))

    End Function

    ''' <summary>
    ''' Marks one print job row in abaDruckChargenSerienNr as printed, or as not printed again when
    ''' reverse is True.
    ''' </summary>
    Public Shared Sub GedrucktDatumSetzen(ByVal man As Mandant, _
                                          ByVal druckJobID As Integer, _
                                          ByVal reverse As Boolean)
        Dim lSqlString As New StringBuilder
        lSqlString.Append("UPDATE abaDruckChargenSerienNr")
        ' VB converts True to -1, so reverse = False writes IstGedruckt = -1 and reverse = True
        ' writes 0.
        lSqlString.AppendFormat(" SET IstGedruckt = {0}", CShort(Not reverse))
        lSqlString.AppendFormat("WHERE Mandant = {0}", man.Id)
        lSqlString.AppendFormat(" AND ID = {0}", druckJobID)
        man.MainDevice.GenericConnection.ExecuteNonQuery(lSqlString.ToString, True)
    End Sub

    ''' <summary>
    ''' The license checks come in pairs for one application ID each; the plain variant passes True
    ''' as the fourth argument to bLicValid, the Dlg variant passes False, and nothing else differs.
    ''' </summary>
    Public Shared Function HatLizenzPalettenverwaltung(ByVal man As Mandant) As Boolean
        Return LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.FR_PPS_PALETTE, Nothing, True, Nothing)
    End Function
    ''' <summary>
    ''' Dlg variant of the pallet check: identical call except the fourth argument is False.
    ''' </summary>
    Public Shared Function HatLizenzPalettenverwaltungDlg(ByVal man As Mandant) As Boolean
        Return LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.FR_PPS_PALETTE, Nothing, False, Nothing)
    End Function

    Public Shared Function HatLizenzChargenverwaltung(ByVal man As Mandant) As Boolean
        Return LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.FR_PPS_CHARGE, Nothing, True, Nothing)
    End Function
    Public Shared Function HatLizenzChargenverwaltungDlg(ByVal man As Mandant) As Boolean
        Return LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.FR_PPS_CHARGE, Nothing, False, Nothing)
    End Function

    Public Shared Function HatLizenzPalettenetikettierung(ByVal man As Mandant) As Boolean
        Return LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.FR_PPS_PALETTE_ETIK, Nothing, True, Nothing)
    End Function
    Public Shared Function HatLizenzPalettenetikettierungDlg(ByVal man As Mandant) As Boolean
        Return LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.FR_PPS_PALETTE_ETIK, Nothing, False, Nothing)
    End Function
    ''' <summary>
    ''' Serial-number pair, declared Dlg first; same True/False split as the other pairs.
    ''' </summary>
    Public Shared Function HatLizenzSeriennummernverwaltungDlg(ByVal man As Mandant) As Boolean
        Return LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.FR_SERIENNUMMER_ERF_ABSCHLUSS, Nothing, False, Nothing)
    End Function
    Public Shared Function HatLizenzSeriennummernverwaltung(ByVal man As Mandant) As Boolean
        Return LicenseProvider.bLicValid(man, abaEnum.SECURITY_APPS.FR_SERIENNUMMER_ERF_ABSCHLUSS, Nothing, True, Nothing)
    End Function

    ''' <summary>
    ''' Matches the batch for the article across all variants; use the overload with auspraegungId
    ''' to restrict to one variant.
    ''' </summary>
    Public Shared Function ChargeExist(ByVal man As Mandant, _
                                       ByVal artikel As String, _
                                       ByVal charge As String) As Boolean

        Dim lSqlString As New StringBuilder
        lSqlString.AppendFormat("(Mandant = {0})", man.Id)
        lSqlString.AppendFormat(" AND (Artikel = {0})", SqlStrings.ToSqlString(artikel))
        lSqlString.AppendFormat(" AND (Charge = {0})", SqlStrings.ToSqlString(charge))

        ' The If/Else only passes through the RowExists result.
        If man.MainDevice.GenericConnection.Lookup.RowExists("Charge", "ELBELORChargen", _
                                                             lSqlString.ToString) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Variant-specific check; ChargeNextLfdNr calls this overload for each candidate name.
    ''' </summary>
    Public Shared Function ChargeExist(ByVal man As Mandant, _
                                       ByVal artikel As String, _
                                       ByVal auspraegungId As Integer, _
                                       ByVal charge As String) As Boolean

        Dim lSqlString As New StringBuilder
        lSqlString.AppendFormat("(Mandant = {0})", man.Id)
        lSqlString.AppendFormat(" AND (Artikel = {0})", SqlStrings.ToSqlString(artikel))
        lSqlString.AppendFormat(" AND (AuspraegungID = {0})", auspraegungId)
        lSqlString.AppendFormat(" AND (Charge = {0})", SqlStrings.ToSqlString(charge))

        If man.MainDevice.GenericConnection.Lookup.RowExists("Charge", "ELBELORChargen", _
                                                             lSqlString.ToString) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the first batch name not yet in ELBELORChargen for this article and variant. If "A1" and
    ''' "A1.1" exist, it tries "A1", "A1.1" and "A1.2" and returns "A1.2". Each try is one database
    ''' lookup. The Int16 counter overflows after 32767 suffixes.
    ''' </summary>
    Public Shared Function ChargeNextLfdNr(ByVal man As Mandant, _
                                           ByVal artikel As String, _
                                           ByVal auspraegungId As Integer, _
                                           ByVal charge As String) As String
        Dim chargeToTest As String = charge
        Dim lfdNr As Int16 = 1
        While ChargeExist(man, artikel, auspraegungId, chargeToTest)
            ' The suffix is always added to the original charge and never to the previous
            ' candidate, so names grow as A1.1, A1.2 rather than A1.1.1.
            chargeToTest = String.Format("{0}.{1}", charge, lfdNr)
            lfdNr += 1
        End While
        Return chargeToTest
    End Function

    ''' <summary>
    ''' In abaSeriennummern the article column is Artikelnummer, unlike Artikel in ELBELORChargen.
    ''' </summary>
    Public Shared Function SeriennummerExist(ByVal man As Mandant, _
                                             ByVal artikel As String, _
                                             ByVal Seriennummer As String) As Boolean
        ' Matches the serial number for the article in any variant; the overload below adds
        ' AuspraegungID to the filter.
        Dim sqlWhere As String = "(Mandant = " & man.Id & ")"
        sqlWhere &= " AND (Artikelnummer = " & SqlStrings.ToSqlString(artikel) & ")"
        sqlWhere &= " AND (Seriennummer = " & SqlStrings.ToSqlString(Seriennummer) & ")"
        Return man.MainDevice.Lookup.RowExists("Seriennummer", "abaSeriennummern", sqlWhere)
    End Function
    ''' <summary>
    ''' Same lookup as above, narrowed to one variant of the article.
    ''' </summary>
    Public Shared Function SeriennummerExist(ByVal man As Mandant, _
                                             ByVal artikel As String, _
                                             ByVal auspraegungId As Integer, _
                                             ByVal seriennummer As String) As Boolean

        Dim lSqlString As New StringBuilder
        lSqlString.AppendFormat("(Mandant = {0})", man.Id)
        lSqlString.AppendFormat(" AND (Artikelnummer = {0})", SqlStrings.ToSqlString(artikel))
        lSqlString.AppendFormat(" AND (AuspraegungID = {0})", auspraegungId)
        lSqlString.AppendFormat(" AND (Seriennummer = {0})", SqlStrings.ToSqlString(seriennummer))

        Return man.MainDevice.Lookup.RowExists("Seriennummer", "abaSeriennummern", lSqlString.ToString)

    End Function

    ''' <summary>
    ''' Returns the production variant configured for the mandant and raises an error instead of
    ''' returning an empty value.
    ''' </summary>
    Public Shared Function GetVarianteProduktion(ByVal man As Mandant) As String

        Dim sVarianteProduktion As String = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.VARIANTE_PRODUKTION)))

        Select Case sVarianteProduktion
            Case ""
                ' The raised error carries the resource text 1101 and this module's name;
                ' TableFertigungsauftraege catches it with On Error Resume Next and shows the
                ' description.
                Err.Raise(-2147216403, BasicFunctions._modulname & "::GetVarianteProduktion", NLSConst.LoadResString(1101))
        End Select

        Return sVarianteProduktion

    End Function

    ''' <summary>
    ''' Reads a mandant property by its numeric ID and converts it to Int32 with ConversionHelper.
    ''' </summary>
    Public Shared ReadOnly Property Betriebsnummer(ByVal man As Mandant) As Integer
        Get

            Return ConversionHelper.ToInt32(man.PropertyManager.GetValue(CInt(250203920)))

        End Get
    End Property

    ''' <summary>
    ''' Returns the highest SchichtID recorded for the mandant, used as the current shift.
    ''' </summary>
    Public Shared Function CurrentSchichtID(ByVal man As Mandant) As Int32

        Dim lSql As New StringBuilder
        Dim lRst As IGenericRecordset = Nothing
        Dim lWhere As String
        Dim lResult As Int32 = 0

        lWhere = String.Format("(Mandant = {0})", man.Id)

        ' WITH (ReadUncommitted) lets the query read rows of uncommitted transactions without
        ' waiting for their locks.
        lSql.Append("SELECT MAX(SchichtID) AS SchichtID FROM abaProduktionSchichten WITH (ReadUncommitted)")
        lSql.AppendFormat(" WHERE {0}", lWhere)
        lRst = man.MainDevice.GenericConnection.OpenRecordset(lSql.ToString)

        ' MAX over no rows still returns one row holding NULL, so the 0 fallback applies only when
        ' no row is read; otherwise the result is whatever ConversionHelper.ToInt32 makes of that
        ' NULL.
        If Not lRst.BOF And Not lRst.EOF Then
            lResult = ConversionHelper.ToInt32(lRst(0))
        End If
        ' The recordset is closed and disposed here, so every path that reaches this point
        ' releases it.
        lRst.Close()
        lRst.Dispose()
        lRst = Nothing

        Return lResult

    End Function

    ''' <summary>
    ''' Returns the Schichtart of the shift with the highest SchichtID for the mandant.
    ''' </summary>
    Public Shared Function CurrentSchichtArt(ByVal man As Mandant) As Int16
        Dim lSql As New StringBuilder
        Dim lSqlMaxID As New StringBuilder
        Dim lWhereStr As New StringBuilder
        Dim lRst As IGenericRecordset = Nothing
        Dim lResult As Int16 = 0

        lWhereStr.AppendFormat("(Mandant = {0})", man.Id)

        lSqlMaxID.Append("(SELECT MAX(SchichtID) FROM abaProduktionSchichten t1 WITH (ReadUncommitted)")
        lSqlMaxID.AppendFormat(" WHERE {0})", lWhereStr.ToString)

        lSql.Append("SELECT Schichtart FROM abaProduktionSchichten WITH (ReadUncommitted)")
        lSql.AppendFormat(" WHERE {0}", lWhereStr.ToString)
        ' The subquery picks the latest SchichtID; if the mandant has no shifts it yields NULL,
        ' the equality then matches nothing, and the function returns 0.
        lSql.AppendFormat(" AND SchichtID = {0}", lSqlMaxID.ToString)
        lRst = man.MainDevice.GenericConnection.OpenRecordset(lSql.ToString)

        If Not lRst.BOF And Not lRst.EOF Then
            lResult = ConversionHelper.ToInt16(lRst(0))
        End If
        lRst.Close()
        lRst.Dispose()
        lRst = Nothing

        Return lResult
    End Function

    ''' <summary>
    ''' Same latest-shift pattern as CurrentSchichtArt, but reads Schichtnummer and builds the SQL
    ''' by plain concatenation.
    ''' </summary>
    Public Shared ReadOnly Property CurrentSchichtNummer(ByVal man As Mandant) As Int16
        Get
            Dim lSql As String
            Dim lSqlMaxID As String
            Dim lWhereStr As String
            Dim lRst As IGenericRecordset = Nothing
            Dim lResult As Int16 = 0

            lWhereStr = "(Mandant = " & man.Id & ")"
            lSqlMaxID = "(SELECT MAX(SchichtID) FROM abaProduktionSchichten t1 WITH (ReadUncommitted)"
            lSqlMaxID = lSqlMaxID & " WHERE " & lWhereStr & ")"
            lSql = "SELECT Schichtnummer FROM abaProduktionSchichten WITH (ReadUncommitted)"
            lSql = lSql & " WHERE " & lWhereStr
            lSql = lSql & " AND SchichtID = " & lSqlMaxID
            lRst = man.MainDevice.GenericConnection.OpenRecordset(lSql)

            If Not lRst.BOF And Not lRst.EOF Then
                lResult = ConversionHelper.ToInt16(lRst(0))
            End If
            lRst.Close()
            lRst.Dispose()
            lRst = Nothing

            Return lResult

        End Get
    End Property

    ''' <summary>
    ''' Reads the shift number of one given shift instead of the latest one.
    ''' </summary>
    Public Shared ReadOnly Property CurrentSchichtNummer(ByVal man As Mandant, ByVal schichtID As Integer) As Int16
        Get

            Dim lWhereStr As String

            lWhereStr = String.Format("Mandant = {0} AND SchichtID = {1}", man.Id, schichtID)
            ' The table argument carries the ReadUncommitted hint, so this lookup reads
            ' uncommitted rows like the other shift queries.
            Return man.MainDevice.GenericConnection.Lookup.GetInt16("Schichtnummer", "abaProduktionSchichten WITH (ReadUncommitted)", lWhereStr)

        End Get
    End Property

    ''' <summary>
    ''' Returns the latest letzteVerarbeitung for one Verursacher; SetDatumPalettenVerarbeitet
    ''' writes the value this reads.
    ''' </summary>
    Public Shared ReadOnly Property GetDatumPalettenVerarbeitet(ByVal man As Mandant, ByVal verursacher As String) As Date
        Get
            Dim lSql As String
            Dim lWhereStr As String
            Dim lRst As IGenericRecordset = Nothing
            ' Fallback is the OLE Automation zero date, so callers can detect "never processed" by
            ' comparing with Date.FromOADate(0).
            Dim lResult As Date = Date.FromOADate(0)

            lWhereStr = "(Mandant = " & man.Id & ")"
            lWhereStr = lWhereStr & " AND (Verursacher = " & SqlStrings.ToSqlString(verursacher) & ")"
            lSql = "SELECT MAX(letzteVerarbeitung) AS letzteVerarbeitung"
            lSql = lSql & " FROM abaAutoVerarbeitenStatus WITH (ReadUncommitted)"
            lSql = lSql & " WHERE " & lWhereStr
            lRst = man.MainDevice.GenericConnection.OpenRecordset(lSql)

            ' As with any MAX query, an unknown Verursacher still gives one NULL row, so the
            ' result then comes from ConversionHelper.ToDateTime on NULL rather than from the
            ' fallback.
            If Not lRst.BOF And Not lRst.EOF Then
                lResult = ConversionHelper.ToDateTime(lRst(0))
            End If
            lRst.Close()
            lRst.Dispose()
            lRst = Nothing

            Return lResult

        End Get
    End Property

    ''' <summary>
    ''' Liste der etikettierungs Bericht zum Einsatz beim Etikettendruck für den AppDesigner.
    ''' </summary>
    ''' <param name="man">eine Mandant</param>
    ''' <param name="etikettenTyp">abaEnum.abaETIKETT_TYPEN</param>
    ''' <returns>Liste der etikettierungs Bericht</returns>
    Public Shared Function EtikettenListeAppDesigner(ByVal man As Mandant, _
                                                     ByVal etikettenTyp As abaEnum.abaETIKETT_TYPEN, _
                                                     ByVal separator As String) As String
        ' An empty bericht skips the Name filter in the overload, so all reports of the label type
        ' are listed.
        Return EtikettenListeAppDesigner(man, etikettenTyp, separator, "")
    End Function

    ''' <summary>
    ''' Liste der etikettierungs Bericht zum Einsatz beim Etikettendruck für den AppDesigner.
    ''' </summary>
    ''' <param name="man">eine Mandant</param>
    ''' <param name="etikettenTyp">abaEnum.abaETIKETT_TYPEN</param>
    ''' <param name="bericht">Berichtsname</param>
    ''' <returns>Liste der etikettierungs Bericht</returns>
    Public Shared Function EtikettenListeAppDesigner(ByVal man As Mandant, _
                                                     ByVal etikettenTyp As abaEnum.abaETIKETT_TYPEN, _
                                                     ByVal separator As String, _
                                                     ByVal bericht As String) As String

        ' nur nachsehen, wenn Berichte vorher definiert sind.
        Dim packages As String = EtikttenPartnerPackages(man, etikettenTyp)
        ' Without configured packages the IN list would be empty, which is invalid SQL, so the
        ' function returns an empty string before querying.
        If String.IsNullOrEmpty(packages) Then
            Return String.Empty
        End If

        If String.IsNullOrEmpty(separator) Then
            separator = ","
        End If

        Dim lResult As New StringBuilder
        Dim lSQLstring As New StringBuilder
        lSQLstring.Append("SELECT KeyValue")
        lSQLstring.Append(", Name")
        ' The metadata cache table name is suffixed with CommonConstants.LibraryVersion, so the
        ' query reads the cache table for the running library version.
        lSQLstring.AppendFormat(" FROM USysMetadataCache{0} WITH (ReadUnCommitted)", CommonConstants.LibraryVersion)
        ' packages is already a list of quoted literals from EtikttenPartnerPackages, and the same
        ' PartnerId::PackageId::GroupName concatenation is compared against it.
        lSQLstring.AppendFormat(" WHERE PartnerId + '::' + PackageId + '::' + GroupName IN ({0})", packages)
        ' Only report parts whose Language is NULL (or literally zzz) are listed, so each report
        ' appears once and not once per language.
        lSQLstring.Append("  AND ResourceType = 'ReportParts' AND isnull(Language, 'zzz') = 'zzz'")
        If Not String.IsNullOrWhiteSpace(bericht) Then
            lSQLstring.AppendFormat("  AND Name = {0}", SqlStrings.ToSqlString(bericht))
        End If
        lSQLstring.Append(" ORDER BY Name")

        Try
            ' The cache is read through GlobalDevice, while the package list came from MainDevice.
            Using lRst As IGenericReader = man.GlobalDevice.GenericConnection.ExecuteReader(lSQLstring.ToString)
                While lRst.Read()
                    If lResult.Length > 0 Then
                        lResult.Append(separator)
                    End If
                    ' Rows become KeyValue;Name with both parts passed through FormatDoubleQuoted,
                    ' and rows are joined by separator; two rows give key1;name1,key2;name2 with
                    ' the default comma.
                    lResult.AppendFormat("{0};{1}", _
                                         StringHelper.FormatDoubleQuoted(lRst.GetString("KeyValue")), _
                                         StringHelper.FormatDoubleQuoted(lRst.GetString("Name")))
                End While
            End Using
        Catch ex As Exception
            ' The exception is rethrown unchanged; the Using block has already closed the reader.
            Throw
        End Try

        Return lResult.ToString

    End Function

    ''' <summary>
    ''' Builds a comma-separated list of quoted PartnerID::PackageID::GroupName values for one label
    ''' type, ready to be placed inside an SQL IN clause.
    ''' </summary>
    Public Shared Function EtikttenPartnerPackages(ByVal man As Mandant, ByVal etikettenTyp As abaEnum.abaETIKETT_TYPEN) As String

        Dim lSQL As New StringBuilder
        Dim lResult As New StringBuilder
        lSQL.Append("SELECT PartnerID + '::' + PackageID + '::' + GroupName AS PartnerPackage")
        lSQL.Append(" FROM abaDruckAppDesignerEinstellungen WITH (ReadUnCommitted)")
        lSQL.Append(" WHERE Mandant = @Mandant")
        lSQL.Append("  AND  EtikettenTyp = @EtikettenTyp")

        ' Mandant and label type are bound as Int16 parameters, so the enum value is narrowed with
        ' CShort.
        Dim lCommand As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(lSQL.ToString, True)
        lCommand.AppendInParameter("Mandant", GetType(Int16), man.Id)
        lCommand.AppendInParameter("EtikettenTyp", GetType(Int16), CShort(etikettenTyp))

        Try
            Using lReader As IGenericReader = lCommand.ExecuteReader
                While lReader.Read
                    If lResult.Length > 0 Then
                        lResult.Append(", ")

                    End If
                    ' Single quotes are doubled so each value is a valid SQL literal; a package
                    ' A::B::C becomes 'A::B::C', and two rows give 'A::B::C', 'D::E::F'.
                    lResult.AppendFormat("'{0}'", Replace(lReader.GetString("PartnerPackage"), "'", "''"))
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try

        Return lResult.ToString()

    End Function

    ''' <summary>
    ''' Substitutes the $…$ placeholder tokens in expression with the mandant's configured labels
    ''' for shipping units, mixed pallets and release states, one token at a time.
    ''' </summary>
    Public Shared Function ReplaceBezRueckverfolgbarkeitPlatzhalter(ByVal man As Mandant, _
                                                                    ByVal expression As String) As String
        Dim lStr As String

        ' Each pair of lines reads the label property, falls back to the default constant when it
        ' is empty, and then handles that token, so the result never relies on an empty label.
        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_VERSANDEINHEIT_EINZAHL_LANG)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_VERSANDEINHEIT_EINZAHL_LANG
        expression = StringHelper.ReplaceString(expression, lStr, _replace_VERSANDEINHEIT_EINZAHL_LANG)
        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_VERSANDEINHEIT_MEHRZAHL_LANG)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_VERSANDEINHEIT_MEHRZAHL_LANG
        expression = StringHelper.ReplaceString(expression, lStr, _replace_VERSANDEINHEIT_MEHRZAHL_LANG)

        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_VERSANDEINHEIT_EINZAHL_KURZ)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_VERSANDEINHEIT_EINZAHL_KURZ
        expression = StringHelper.ReplaceString(expression, lStr, _replace_VERSANDEINHEIT_EINZAHL_KURZ)
        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_VERSANDEINHEIT_MEHRZAHL_KURZ)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_VERSANDEINHEIT_MEHRZAHL_KURZ
        expression = StringHelper.ReplaceString(expression, lStr, _replace_VERSANDEINHEIT_MEHRZAHL_KURZ)

        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_MISCHPALETTE_EINZAHL)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_MISCHPALETTE_EINZAHL
        expression = StringHelper.ReplaceString(expression, lStr, _replace_MISCHPALETTE_EINZAHL)
        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_MISCHPALETTE_MEHRZAHL)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_MISCHPALETTE_MEHRZAHL
        expression = StringHelper.ReplaceString(expression, lStr, _replace_MISCHPALETTE_MEHRZAHL)

        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_SONDERFREIGABE_KURZ)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_SONDERFREIGABE_KURZ
        expression = StringHelper.ReplaceString(expression, lStr, _replace_SONDERFREIGABE_KURZ)
        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_SONDERFREIGABE_LANG)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_SONDERFREIGABE_LANG
        expression = StringHelper.ReplaceString(expression, lStr, _replace_SONDERFREIGABE_LANG)

        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_GESPERRT_KURZ)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_GESPERRT_KURZ
        expression = StringHelper.ReplaceString(expression, lStr, _replace_GESPERRT_KURZ)
        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_GESPERRT_LANG)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_GESPERRT_LANG
        expression = StringHelper.ReplaceString(expression, lStr, _replace_GESPERRT_LANG)

        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_FREIGEGEBEN_KURZ)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_FREIGEGEBEN_KURZ
        expression = StringHelper.ReplaceString(expression, lStr, _replace_FREIGEGEBEN_KURZ)
        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_FREIGEGEBEN_LANG)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_FREIGEGEBEN_LANG
        expression = StringHelper.ReplaceString(expression, lStr, _replace_FREIGEGEBEN_LANG)

        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_UNGEPRUEFT_KURZ)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_UNGEPRUEFT_KURZ
        expression = StringHelper.ReplaceString(expression, lStr, _replace_UNGEPRUEFT_KURZ)
        lStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_UNGEPRUEFT_LANG)))
        If Info.IsNullOrEmpty(lStr) Then lStr = _default_BEZ_UNGEPRUEFT_LANG
        expression = StringHelper.ReplaceString(expression, lStr, _replace_UNGEPRUEFT_LANG)

        Return expression
    End Function

    ''' <summary>
    ''' Returns the table name for production orders that matches the production variant; an empty
    ''' varianteProduktion makes it read the mandant's setting first.
    ''' </summary>
    Public Shared Function TableFertigungsauftraege(ByRef man As Mandant, Optional ByVal varianteProduktion As String = Nothing) As String

        On Error GoTo lErr

        If Info.IsNullOrEmpty(varianteProduktion) Then
            ' This local handler catches the error GetVarianteProduktion raises when no variant is
            ' configured, instead of sending it to lErr.
            On Error Resume Next

            varianteProduktion = GetVarianteProduktion(man)
            If Err.Number Then
                ' A missing variant is reported in a message box and the function returns an empty
                ' table name, so callers must handle String.Empty.
                Message(Err.Description, MsgBoxStyle.Critical, My.Application.Info.Title)
                Err.Clear()
                Return String.Empty
            End If

        End If

        ' Restores the general handler before the Select Case, so later errors go to the dialog at
        ' lErr.
        On Error GoTo lErr
        ' Only VAR_PROD_BRARARIX maps to TABLE_FA_BELEGE_PPS; any other variant string, including
        ' unknown ones, maps to TABLE_FA_BELEGE_PPS_KEINE.
        Select Case varianteProduktion
            Case abaEnum.VAR_PROD_BRARARIX
                TableFertigungsauftraege = abaEnum.TABLE_FA_BELEGE_PPS
            Case Else
                TableFertigungsauftraege = abaEnum.TABLE_FA_BELEGE_PPS_KEINE
        End Select
        ' Exit Function keeps normal execution from running into the error handler below.
        Exit Function

lErr:
        ' The user chooses how to continue after an error: Abort, Retry or Ignore. Stop only
        ' breaks into the debugger when debug mode is configured.
        Select Case MessageBox.Show(Err.Description, "BasicFunctions::gsTableFertigungsauftraege", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Hand)
            ' Abort leaves the Select Case and ends the function with whatever return value was
            ' set so far.
            Case Windows.Forms.DialogResult.Abort
                If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                    Stop
                End If
            Case Windows.Forms.DialogResult.Retry
                If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                    Stop
                End If
                ' Resume runs the failing statement again, so Retry repeats until it succeeds or
                ' the user picks another button.
                Resume
            Case Windows.Forms.DialogResult.Ignore
                If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                    Stop
                End If
                ' Resume Next continues with the statement after the one that failed.
                Resume Next
        End Select

    End Function

    ''' <summary>
    ''' Records the last processing time for a Verursacher; unlike its reading counterpart it is an
    ''' instance method, so callers need a BasicFunctions instance.
    ''' </summary>
    Public Sub SetDatumPalettenVerarbeitet(ByRef man As Mandant, ByVal verursacher As String, ByVal datum As Date)
        Dim lSql As String
        Dim lWhereStr As String

        lWhereStr = "(Mandant = " & man.Id & ")"
        lWhereStr = lWhereStr & " AND (Verursacher = " & SqlStrings.ToSqlString(verursacher) & ")"

        ' Updates the existing row for the mandant and Verursacher, or inserts one, so a
        ' Verursacher is expected to have a single row.
        If man.MainDevice.Lookup.RowExists("letzteVerarbeitung", "abaAutoVerarbeitenStatus", _
         lWhereStr) Then
            ' DateTimeHelper.DateToAdo renders the date as SQL text, which is the same in the
            ' UPDATE and the INSERT branch.
            lSql = "UPDATE abaAutoVerarbeitenStatus SET letzteVerarbeitung = " & DateTimeHelper.DateToAdo(datum, True)
            lSql = lSql & " WHERE " & lWhereStr
        Else
            lSql = "INSERT INTO abaAutoVerarbeitenStatus"
            lSql = lSql & " ("
            lSql = lSql & "  Mandant"
            lSql = lSql & ", Verursacher"
            lSql = lSql & ", letzteVerarbeitung"
            lSql = lSql & " )"
            lSql = lSql & " VALUES"
            lSql = lSql & " ("
            lSql = lSql & man.Id
            lSql = lSql & ", " & SqlStrings.ToSqlString(verursacher)
            lSql = lSql & ", " & DateTimeHelper.DateToAdo(datum, True)
            lSql = lSql & " )"
        End If
        man.MainDevice.GenericConnection.ExecuteNonQuery(lSql, False, False)

    End Sub

    ''' <summary>
    ''' Looks up the display name of a blocking reason in ELBELORGruppen; the Typ constant separates
    ''' blocking reasons from special releases in the same table.
    ''' </summary>
    Public Shared Function SperrgrundBezeichnung(ByVal man As Mandant, ByVal sperrgrund As Integer) As String
        Dim sqlWhere As New StringBuilder
        sqlWhere.AppendFormat("(Mandant = {0})", man.Id)
        sqlWhere.AppendFormat(" AND (Typ = {0})", 1250203802) 'Sperrgrund
        ' The integer is converted through CObj and ToSqlString, so Gruppe is compared with the
        ' reason number as text.
        sqlWhere.AppendFormat(" AND (Gruppe = {0})", SqlStrings.ToSqlString(CObj(sperrgrund)))
        ' An unknown reason yields an empty string rather than an error.
        Return man.MainDevice.Lookup.GetString("Bezeichnung", "ELBELORGruppen", sqlWhere.ToString, "")
    End Function

    ''' <summary>
    ''' Same lookup as SperrgrundBezeichnung under the special-release Typ; the group key is already
    ''' a string here.
    ''' </summary>
    Public Shared Function SonderfreigabeBezeichnung(ByVal man As Mandant, ByVal sonderfreigabe As String) As String
        Dim sqlWhere As New StringBuilder
        sqlWhere.AppendFormat("(Mandant = {0})", man.Id)
        sqlWhere.AppendFormat(" AND (Typ = {0})", 1250203803) 'Sonderfreigabe
        sqlWhere.AppendFormat(" AND (Gruppe = {0})", SqlStrings.ToSqlString(sonderfreigabe))
        Return man.MainDevice.Lookup.GetString("Bezeichnung", "ELBELORGruppen", sqlWhere.ToString, "")
    End Function

    ''' <summary>
    ''' Returns the configured short or long label for a release status, read from the same
    ''' properties as the placeholder replacement.
    ''' </summary>
    Public Shared Function FreigabeStatusBezeichnung(ByVal man As Mandant, ByVal freigabeStatus As abaEnum.abaFREIGABE_STATUS, ByVal shortValue As Boolean) As String
        Dim statusStr As String = String.Empty

        Select Case freigabeStatus
            ' Undefined shows the same label as Ungeprueft.
            Case abaEnum.abaFREIGABE_STATUS.Undefined, _
                 abaEnum.abaFREIGABE_STATUS.Ungeprueft
                If shortValue Then
                    statusStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_UNGEPRUEFT_KURZ)))
                Else
                    statusStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_UNGEPRUEFT_LANG)))
                End If
            Case abaEnum.abaFREIGABE_STATUS.Gesperrt
                If shortValue Then
                    statusStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_GESPERRT_KURZ)))
                Else
                    statusStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_GESPERRT_LANG)))
                End If
            Case abaEnum.abaFREIGABE_STATUS.Freigegeben
                If shortValue Then
                    statusStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_FREIGEGEBEN_KURZ)))
                Else
                    statusStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_FREIGEGEBEN_LANG)))
                End If
            Case abaEnum.abaFREIGABE_STATUS.Sonderfreigabe
                If shortValue Then
                    statusStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_SONDERFREIGABE_KURZ)))
                Else
                    statusStr = ConversionHelper.ToString(man.PropertyManager.GetValue(CInt(PropertyIDs.BEZ_SONDERFREIGABE_LANG)))
                End If
        End Select

        ' An empty property or an enum value not listed above gives an empty string; the default
        ' constants are not applied here.
        Return statusStr
    End Function

    ''' <summary>
    ''' Combines the current release status with a new one so that a more restrictive status wins
    ''' and a less restrictive one never lifts it.
    ''' </summary>
    Public Shared Function GetFreigabestatus(ByVal statusCurrent As abaEnum.abaFREIGABE_STATUS, ByVal statusNeu As abaEnum.abaFREIGABE_STATUS) As abaEnum.abaFREIGABE_STATUS

        Try

            Select Case statusCurrent
                Case abaEnum.abaFREIGABE_STATUS.Undefined
                    statusCurrent = statusNeu
                ' Gesperrt is final: no new status changes it.
                Case abaEnum.abaFREIGABE_STATUS.Gesperrt
                ' From Ungeprueft only Gesperrt moves the status; a new Freigegeben leaves it
                ' Ungeprueft.
                Case abaEnum.abaFREIGABE_STATUS.Ungeprueft
                    If (statusNeu = abaEnum.abaFREIGABE_STATUS.Gesperrt) Then
                        statusCurrent = abaEnum.abaFREIGABE_STATUS.Gesperrt
                    End If
                ' Freigegeben drops to Gesperrt or Ungeprueft; an Undefined or Freigegeben new
                ' status leaves it unchanged.
                Case abaEnum.abaFREIGABE_STATUS.Freigegeben
                    Select Case statusNeu
                        Case abaEnum.abaFREIGABE_STATUS.Undefined
                        Case abaEnum.abaFREIGABE_STATUS.Gesperrt
                            statusCurrent = abaEnum.abaFREIGABE_STATUS.Gesperrt
                        Case abaEnum.abaFREIGABE_STATUS.Ungeprueft
                            statusCurrent = abaEnum.abaFREIGABE_STATUS.Ungeprueft
                        Case abaEnum.abaFREIGABE_STATUS.Freigegeben
                    End Select
            End Select

            ' Statuses not listed, such as Sonderfreigabe as current status, are returned
            ' unchanged; e.g. Freigegeben with Ungeprueft gives Ungeprueft, and Undefined with
            ' Freigegeben gives Freigegeben.
            Return statusCurrent

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Resolves a pallet's sGUID to its shipping unit number and document year through the ByRef
    ''' outputs.
    ''' </summary>
    Public Shared Sub PaletteGUID2Key(ByVal man As Mandant, ByVal guid As String, ByRef nve As String, ByRef belegjahr As Int16)

        Dim lRsts As IGenericRecordset = Nothing
        Dim sqlWhere As String
        Dim sqlStrRecordset As String

        ' Outputs are reset first, so every early exit leaves nve as Nothing and belegjahr as 0.
        nve = Nothing
        belegjahr = 0    'Wird als Par. übergeben, um nicht benötigt, hier aber abgehandelt

        ' An empty guid returns the reset values without a query.
        If Info.IsNullOrEmpty(guid) Then Exit Sub

        sqlWhere = "(Mandant=" & man.Id & ")"
        sqlWhere = sqlWhere & " AND (sGUID=" & SqlStrings.ToSqlString(guid) & ")"

        sqlStrRecordset = "SELECT Versandeinheit, Belegjahr"
        sqlStrRecordset = sqlStrRecordset & " FROM abaPaletten WITH (ReadUnCommitted)"
        sqlStrRecordset = sqlStrRecordset & " WHERE " & sqlWhere

        On Error Resume Next
        lRsts = man.MainDevice.GenericConnection.OpenRecordset(sqlStrRecordset, True)
        ' An error equal to CustomErr.ERR_FTBNONAME ends the sub with the reset outputs.
        If Err.Number = CustomErr.ERR_FTBNONAME Then Exit Sub
        On Error GoTo 0
        ' Or here has the same effect as the And checks elsewhere: both flags must be False for a
        ' row to be read.
        If Not (lRsts.BOF Or lRsts.EOF) Then
            ' The constant's value Versandeinheit equals the selected column name, so this reads
            ' the Versandeinheit column.
            nve = ConversionHelper.ToString(lRsts.Item(_default_BEZ_VERSANDEINHEIT_EINZAHL_LANG))
            belegjahr = ConversionHelper.ToInt16(lRsts.Item("Belegjahr"))
        End If
        lRsts.Close()
        lRsts.Dispose()
        lRsts = Nothing
    End Sub

    ''' <summary>
    ''' Builds a WHERE fragment that matches column against each comma-separated machine number,
    ''' whether the column holds a single number or a comma list.
    ''' </summary>
    Public Shared Function GetClause4Maschinennummer(ByVal maschinennummer As String, ByVal column As String) As String
        Dim lSqlString As New StringBuilder
        Dim clause As New StringBuilder
        Dim count As Int16
        Dim idx As Int16
        Dim value As String

        ' Die Maschinen werden auf zwei Arten eingegeben:
        ' 1. mit ', ' getrennte Liste
        ' 2. ein Wert ohne Liste
        ' -> die where - Klausel muss darauf ausgelegt werden.

        maschinennummer = StringHelper.Trim(maschinennummer)
        If Info.IsNullOrEmpty(maschinennummer) Then
            Return ""
        End If

        clause.Append("(")
        ' Items are read one by one by position via Expression.Parse over the range 1 to count.
        count = Expression.Count(maschinennummer, ",")
        For idx = 1 To count
            value = Expression.Parse(maschinennummer, idx, ",")
            ' likeValue only doubles single quotes because it is placed inside the LIKE literals
            ' by hand, while the equality test uses SqlStrings.ToSqlString.
            Dim likeValue As String = Replace(value, "'", "''")
            If idx > 1 Then
                clause.Append(" OR ")
            End If
            ' Werte im clust mit "," getrennt
            lSqlString = New StringBuilder
            lSqlString.Append("(")
            ' Four alternatives per machine: exact match, or the machine as last, first or middle
            ' item of the column's list after spaces are removed; for M1 the list M2, M1 is
            ' matched by the LIKE '%,M1' branch.
            lSqlString.AppendFormat(" ({0} = {1})", _
                                    column, SqlStrings.ToSqlString(value))
            lSqlString.AppendFormat(" OR (REPLACE({0}, ' ', '') LIKE '%,{1}')", _
                                    column, likeValue)
            lSqlString.AppendFormat(" OR (REPLACE({0}, ' ', '') LIKE '{1},%')", _
                                    column, likeValue)
            lSqlString.AppendFormat(" OR (REPLACE({0}, ' ', '') LIKE '%,{1},%')", _
                                    column, likeValue)
            lSqlString.Append(")")
            clause.Append(lSqlString.ToString)
        Next
        ' For input M1,M2 the result is two such groups joined by OR inside one outer pair of
        ' parentheses; empty input returns an empty string, so callers must not append it after
        ' AND unchecked.
        clause.Append(")")

        ' im column steht EIN Wert, der kann nicht mit ', ' getrennt sein.
        ' wenn es mehrere Maschinen gibt, wird das feld leer, oder
        ' enthält ein '-'
        Return clause.ToString()

    End Function

    ''' <summary>
    ''' Simpler form that only tests exact equality for each listed machine, with no LIKE matching
    ''' inside column lists.
    ''' </summary>
    Public Shared Function GetClause4Maschinennummer2(ByVal maschinennummer As String, ByVal column As String) As String
        Dim lSqlString As New StringBuilder
        Dim count As Int16
        Dim idx As Int16
        Dim value As String

        ' Die Maschinen werden auf zwei Arten eingegeben:
        ' 1. mit ', ' getrennte Liste
        ' 2. ein Wert ohne Liste
        ' -> die where - Klausel muss darauf ausgelegt werden.

        maschinennummer = StringHelper.Trim(maschinennummer)
        If Info.IsNullOrEmpty(maschinennummer) Then
            Return String.Empty
        End If

        lSqlString.Append("(")
        count = Expression.Count(maschinennummer, ",")
        For idx = 1 To count
            value = Expression.Parse(maschinennummer, idx, ",")
            If idx > 1 Then
                lSqlString.Append(" OR ")
            End If
            ' Werte im clust mit "," getrennt
            lSqlString.AppendFormat(" ({0} = {1})", _
                                    column, SqlStrings.ToSqlString(value))

        Next
        lSqlString.Append(")")

        ' im column steht der gesamte Wert der Maschinen, getrennt mit ', '
        Return lSqlString.ToString()

    End Function

    ''' <summary>
    ''' Tells whether an article is flagged as a pallet article through the USER_IstPalettenArtikel
    ''' field of ELBELORArtikel.
    ''' </summary>
    Public Shared Function IstPalettenArtikel(ByVal man As Mandant, ByVal artikelnummer As String) As Boolean
        If Info.IsNullOrEmpty(artikelnummer) Then
            Return False
        End If

        Dim lSqlString As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", _
                                                 man.Id, SqlStrings.ToSqlString(artikelnummer))

        ' An empty article number returns False above without a database call.
        Return man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_IstPalettenArtikel", _
                                                                  "ELBELORArtikel", lSqlString)

    End Function

    ''' <summary>
    ''' Passes straight through to PPSIntegration.RefreshAenderungsinfoFaBeleg.
    ''' </summary>
    Public Shared Sub RefreshAenderungsinfoFaBeleg(ByVal man As Mandant, ByVal faBeleg As _PPS_.Fertigungsauftrag.Beleg)

        PPSIntegration.RefreshAenderungsinfoFaBeleg(man, faBeleg)

    End Sub

    ''' <summary>
    ''' Picks the storage place for a feedback: for outside production, the place of the
    ''' subcontractor; otherwise the place already set on the feedback.
    ''' </summary>
    Public Shared Function GetLagerplatzForRueckmeldung(ByVal man As Mandant, ByVal rm As Rueckmeldung, ByVal istFremdfertigung As Boolean) As Int32
        If istFremdfertigung Then
            Try
                Dim lSqlString As New StringBuilder
                ' Reads the subcontractor of the order position of type FF that belongs to the
                ' feedback's document handle.
                lSqlString.AppendFormat("Mandant = {0} AND BelID = {1} AND RessourceTyp = '{2}'", _
                                         man.Id, rm.BelegHandle, "FF")
                Dim fremdfertiger As String = man.MainDevice.GenericConnection.Lookup.GetString("Fremdfertiger", _
                                                                                                "ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)", _
                                                                                                lSqlString.ToString)

                lSqlString = New StringBuilder
                ' The subcontractor code is then matched against Lagerkennung to find the storage
                ' place ID.
                lSqlString.AppendFormat("Mandant = {0} AND Lagerkennung = {1}", man.Id, SqlStrings.ToSqlString(fremdfertiger))

                Return man.MainDevice.GenericConnection.Lookup.GetInt32("PlatzID", "ELBELORLagerplaetze WITH (ReadUnCommitted)", lSqlString.ToString)

            Catch ex As Exception
                Throw
            End Try

        Else
            ' In-house feedback uses its own LagerplatzHandle and makes no database call.
            Return rm.LagerplatzHandle
        End If
    End Function

    ''' <summary>
    ''' Reads the pallet export flag of a document type by its code; the result is 0 when the field
    ''' has no value.
    ''' </summary>
    Public Shared Function BelegartPalettenExport(ByVal man As Mandant, ByVal belegKennzeichen As String, ByVal erfassungsart As Erfassungsart) As Int16
        Dim lSqlString As New StringBuilder
        lSqlString.AppendFormat("Kennzeichen = {0}", SqlStrings.ToSqlString(belegKennzeichen))
        ' Einkauf reads the purchase document-type table KHKEKBelegarten; every other
        ' Erfassungsart reads the sales table KHKVKBelegarten.
        Select Case erfassungsart
            Case Global.Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf
                Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("USER_PalettenExport", _
                                                                               "KHKEKBelegarten", _
                                                                               lSqlString.ToString, 0))
            Case Else
                Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("USER_PalettenExport", _
                                                                               "KHKVKBelegarten", _
                                                                               lSqlString.ToString, 0))
        End Select
    End Function
    ''' <summary>
    ''' Overload for an already loaded Belegart: reads the same field through its user properties
    ''' instead of a table lookup.
    ''' </summary>
    Public Shared Function BelegartPalettenExport(ByVal man As Mandant, ByVal belegart As Belegart) As Int16
        Return ConversionHelper.ToInt16(belegart.UserProperties(man)("USER_PalettenExport").Value)
    End Function
    ''' <summary>
    ''' Same purchase/sales split as BelegartPalettenExport, for the transport unit export flag.
    ''' </summary>
    Public Shared Function BelegartTransporteinheitenExport(ByVal man As Mandant, ByVal belegKennzeichen As String, ByVal erfassungsart As Erfassungsart) As Int16
        Dim lSqlString As New StringBuilder
        lSqlString.AppendFormat("Kennzeichen = {0}", SqlStrings.ToSqlString(belegKennzeichen))
        Select Case erfassungsart
            Case Global.Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf
                Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("USER_TransporteinheitenExport", _
                                                                               "KHKEKBelegarten", _
                                                                               lSqlString.ToString, 0))
            Case Else
                Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("USER_TransporteinheitenExport", _
                                                                               "KHKVKBelegarten", _
                                                                               lSqlString.ToString, 0))
        End Select
    End Function
    ''' <summary>
    ''' Reads the transport unit flag through the Belegart user properties.
    ''' </summary>
    Public Shared Function BelegartTransporteinheitenExport(ByVal man As Mandant, ByVal belegart As Belegart) As Int16
        Return ConversionHelper.ToInt16(belegart.UserProperties(man)("USER_TransporteinheitenExport").Value)
    End Function
    ''' <summary>
    ''' Same purchase/sales split for the batch export flag.
    ''' </summary>
    Public Shared Function BelegartChargenExport(ByVal man As Mandant, ByVal belegKennzeichen As String, ByVal erfassungsart As Erfassungsart) As Int16
        Dim lSqlString As New StringBuilder
        lSqlString.AppendFormat("Kennzeichen = {0}", SqlStrings.ToSqlString(belegKennzeichen))
        Select Case erfassungsart
            Case Global.Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf
                Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("USER_ChargenExport", _
                                                                               "KHKEKBelegarten", _
                                                                               lSqlString.ToString, 0))
            Case Else
                Return ConversionHelper.ToInt16(man.MainDevice.Lookup.GetValue("USER_ChargenExport", _
                                                                               "KHKVKBelegarten", _
                                                                               lSqlString.ToString, 0))
        End Select
    End Function
    ''' <summary>
    ''' Reads the batch export flag through the Belegart user properties.
    ''' </summary>
    Public Shared Function BelegartChargenExport(ByVal man As Mandant, ByVal belegart As Belegart) As Int16
        Return ConversionHelper.ToInt16(belegart.UserProperties(man)("USER_ChargenExport").Value)
    End Function

#End Region

End Class
