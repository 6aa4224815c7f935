Imports Renlarex.Core.Tools
Imports System.Text.RegularExpressions

''' <summary>
''' Führt Namensersetzung der Platzhalter mit Mandanten bzw. Default-konfigurierten Eigenschaften durch.
''' </summary>
Public NotInheritable Class RVBStringsMatchReplacer

    ''' <summary>
    ''' Platzhalter für die konfigurierte Bezeichnung für VersanEINHEIT in Singular
    ''' </summary>
    Private Const _replace_VERSANDEINHEIT_EINZAHL_LANG As String = "\$PaletteLang\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Bezeichnung für VersanEINHEITen in Plural
    ''' </summary>
    Private Const _replace_VERSANDEINHEIT_MEHRZAHL_LANG As String = "\$PalettenLang\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Abkürzung für VersanEINHEIT in Singular
    ''' </summary>
    Private Const _replace_VERSANDEINHEIT_EINZAHL_KURZ As String = "\$PaletteKurz\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Abkürzung für VersanEINHEITen in Plural
    ''' </summary>
    Private Const _replace_VERSANDEINHEIT_MEHRZAHL_KURZ As String = "\$PalettenKurz\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Bezeichnung des Artikel-Typs 2 Mischpalette in Singular
    ''' </summary>
    Private Const _replace_MISCHPALETTE_EINZAHL As String = "\$Mischpalette\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Bezeichnung des Artikel-Typs 2 Mischpalette in Plural
    ''' </summary>
    Private Const _replace_MISCHPALETTE_MEHRZAHL As String = "\$Mischpaletten\$"

    ''' <summary>
    ''' Platzhalter der konfigurierten Abkürzung für Sonderfreigabe
    ''' </summary>
    Private Const _replace_SONDERFREIGABE_KURZ As String = "\$SonderfreigabeKurz\$"

    ''' <summary>
    ''' Platzhalter der konfigurierten Bezeichnung für Sonderfreigabe
    ''' </summary>
    Private Const _replace_SONDERFREIGABE_LANG As String = "\$SonderfreigabeLang\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Abkürzung für gesperrt.
    ''' </summary>
    Private Const _replace_GESPERRT_KURZ As String = "\$GesperrtKurz\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Bezeichnung für gesperrt.
    ''' </summary>
    Private Const _replace_GESPERRT_LANG As String = "\$GesperrtLang\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Abkürzung für freigegeben.
    ''' </summary>
    Private Const _replace_FREIGEGEBEN_KURZ As String = "\$FreigegebenKurz\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Bezeichnung für freigegeben.
    ''' </summary>
    Private Const _replace_FREIGEGEBEN_LANG As String = "\$FreigegebenLang\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Abkürzung für ungeprüft.
    ''' </summary>
    Private Const _replace_UNGEPRUEFT_KURZ As String = "\$UngeprueftKurz\$"

    ''' <summary>
    ''' Platzhalter für die konfigurierte Bezeichnung für ungeprüft.
    ''' </summary>
    Private Const _replace_UNGEPRUEFT_LANG As String = "\$UngeprueftLang\$"


    ''' <summary>
    ''' Standard-Bezeichnung für VersanEINHEIT in Singular
    ''' </summary>
    Private Const _default_BEZ_VERSANDEINHEIT_EINZAHL_LANG As String = "Versandeinheit"

    ''' <summary>
    ''' Standard-Bezeichnung für VersanEINHEITen in Plural
    ''' </summary>
    Private Const _default_BEZ_VERSANDEINHEIT_MEHRZAHL_LANG As String = "Versandeinheiten"

    ''' <summary>
    ''' Standard-Abkürzung für VersanEINHEIT in Singular
    ''' </summary>
    Private Const _default_BEZ_VERSANDEINHEIT_EINZAHL_KURZ As String = "VE"

    ''' <summary>
    ''' Standard-Abkürzung für VersanEINHEITen in Plural
    ''' </summary>
    Private Const _default_BEZ_VERSANDEINHEIT_MEHRZAHL_KURZ As String = "VEs"

    ''' <summary>
    ''' Standard-Bezeichnung für Artikel-Typ 2 Mischpalette in Singular
    ''' </summary>
    Private Const _default_BEZ_MISCHPALETTE_EINZAHL As String = "Mischpalette"

    ''' <summary>
    ''' Standard-Bezeichnung für Artikel-Typ 2 Mischpaletten in Plural
    ''' </summary>
    Private Const _default_BEZ_MISCHPALETTE_MEHRZAHL As String = "Mischpaletten"

    ''' <summary>
    ''' Standard-Abkürzung für Sonderfreigabe in Singular
    ''' </summary>
    Private Const _default_BEZ_SONDERFREIGABE_KURZ As String = "S"

    ''' <summary>
    ''' Standard-Bezeichnung für Sonderfreigabe in Singular
    ''' </summary>
    Private Const _default_BEZ_SONDERFREIGABE_LANG As String = "Sonderfreigabe"

    ''' <summary>
    ''' Standard-Abkürzung für den Rückverfolgbarkeit Status gesperrt.
    ''' </summary>
    Private Const _default_BEZ_GESPERRT_KURZ As String = "G"

    ''' <summary>
    ''' Standard-Bezeichnung für den Rückverfolgbarkeit Status gesperrt.
    ''' </summary>
    Private Const _default_BEZ_GESPERRT_LANG As String = "Gesperrt"

    ''' <summary>
    ''' Standard-Abkürzung für den Rückverfolgbarkeit Status freigegeben.
    ''' </summary>
    Private Const _default_BEZ_FREIGEGEBEN_KURZ As String = "F"

    ''' <summary>
    ''' Standard-Bezeichnung für den Rückverfolgbarkeit Status freigegeben.
    ''' </summary>
    Private Const _default_BEZ_FREIGEGEBEN_LANG As String = "Freigegeben"

    ''' <summary>
    ''' Standard-Abkürzung für den Rückverfolgbarkeit Status ungeprüft.
    ''' </summary>
    Private Const _default_BEZ_UNGEPRUEFT_KURZ As String = "U"

    ''' <summary>
    ''' Standard-Bezeichnung für den Rückverfolgbarkeit Status ungeprüft.
    ''' </summary>
    Private Const _default_BEZ_UNGEPRUEFT_LANG As String = "Ungeprüft"


    ''' <summary>
    ''' Maps each escaped placeholder to the designation read for the client. It is filled once
    ''' in the constructor and only read afterwards.
    ''' </summary>
    Private _replacePatterns As Dictionary(Of String, String)

    ''' <summary>
    ''' Holds the cached instance for the client it was built for; it is rebuilt when another client is passed.
    ''' </summary>
    Private Shared replacer As RVBStringsMatchReplacer
    Private Shared replacerMandant As Renlarex.OfficeLine.Engine.Mandant
    Private Shared classLocker As New Object

    ''' <summary>
    ''' Keys are regex-escaped placeholders such as "\$PaletteLang\$", and a match yields the
    ''' unescaped text "$PaletteLang$". Each match is escaped again by turning "$" into "\$" to
    ''' find its dictionary entry. So a new key may escape only "$"; any other escaped character
    ''' would make the lookup fail with KeyNotFoundException. The MatchEvaluator inserts each
    ''' configured name literally, so a "$" inside a name is not read as a substitution token.
    ''' Text without placeholders comes back unchanged.
    ''' </summary>
    Private Function MultipleReplace(text As String) As String
        ' All keys are joined into one alternation, so the text is scanned only once. The
        ' closing "\$" keeps "$Mischpalette$" from matching inside "$Mischpaletten$", so the
        ' order of the keys does not matter.
        Return Regex.Replace(text, $"({String.Join("|", _replacePatterns.Keys.ToArray)})", Function(m As Match) _replacePatterns(m.Value.Replace("$", "\$")))
    End Function

    ''' <summary>
    ''' Reads every designation from the client's PropertyManager and passes the built-in
    ''' default as the fallback. Dictionary.Add throws on a duplicate key, so every placeholder
    ''' constant must be distinct.
    ''' </summary>
    Private Sub New(man As Renlarex.OfficeLine.Engine.Mandant)
        _replacePatterns = New Dictionary(Of String, String)

        _replacePatterns.Add(_replace_VERSANDEINHEIT_EINZAHL_LANG, ConversionHelper.ToString(man.PropertyManager.GetValue(250203712, _default_BEZ_VERSANDEINHEIT_EINZAHL_LANG)))
        _replacePatterns.Add(_replace_VERSANDEINHEIT_MEHRZAHL_LANG, ConversionHelper.ToString(man.PropertyManager.GetValue(250203713, _default_BEZ_VERSANDEINHEIT_MEHRZAHL_LANG)))
        _replacePatterns.Add(_replace_VERSANDEINHEIT_EINZAHL_KURZ, ConversionHelper.ToString(man.PropertyManager.GetValue(250203714, _default_BEZ_VERSANDEINHEIT_EINZAHL_KURZ)))
        _replacePatterns.Add(_replace_VERSANDEINHEIT_MEHRZAHL_KURZ, ConversionHelper.ToString(man.PropertyManager.GetValue(250203715, _default_BEZ_VERSANDEINHEIT_MEHRZAHL_KURZ)))
        _replacePatterns.Add(_replace_MISCHPALETTE_EINZAHL, ConversionHelper.ToString(man.PropertyManager.GetValue(250203716, _default_BEZ_MISCHPALETTE_EINZAHL)))
        _replacePatterns.Add(_replace_MISCHPALETTE_MEHRZAHL, ConversionHelper.ToString(man.PropertyManager.GetValue(250203717, _default_BEZ_MISCHPALETTE_MEHRZAHL)))
        _replacePatterns.Add(_replace_SONDERFREIGABE_KURZ, ConversionHelper.ToString(man.PropertyManager.GetValue(250203827, _default_BEZ_SONDERFREIGABE_KURZ)))
        _replacePatterns.Add(_replace_SONDERFREIGABE_LANG, ConversionHelper.ToString(man.PropertyManager.GetValue(250203808, _default_BEZ_SONDERFREIGABE_LANG)))
        _replacePatterns.Add(_replace_GESPERRT_KURZ, ConversionHelper.ToString(man.PropertyManager.GetValue(250203828, _default_BEZ_GESPERRT_KURZ)))
        _replacePatterns.Add(_replace_GESPERRT_LANG, ConversionHelper.ToString(man.PropertyManager.GetValue(250203804, _default_BEZ_GESPERRT_LANG)))
        _replacePatterns.Add(_replace_FREIGEGEBEN_KURZ, ConversionHelper.ToString(man.PropertyManager.GetValue(250203829, _default_BEZ_FREIGEGEBEN_KURZ)))
        _replacePatterns.Add(_replace_FREIGEGEBEN_LANG, ConversionHelper.ToString(man.PropertyManager.GetValue(250203805, _default_BEZ_FREIGEGEBEN_LANG)))
        _replacePatterns.Add(_replace_UNGEPRUEFT_KURZ, ConversionHelper.ToString(man.PropertyManager.GetValue(250203830, _default_BEZ_UNGEPRUEFT_KURZ)))
        _replacePatterns.Add(_replace_UNGEPRUEFT_LANG, ConversionHelper.ToString(man.PropertyManager.GetValue(250203806, _default_BEZ_UNGEPRUEFT_LANG)))
    End Sub

    ''' <summary>
    ''' The instance is checked under the lock, so concurrent calls see a consistent instance.
    ''' The cached instance is reused while the same client is passed, and rebuilt with the
    ''' designations of another client when a different one is passed.
    ''' </summary>
    Private Shared Function Instance(man As Renlarex.OfficeLine.Engine.Mandant) As RVBStringsMatchReplacer
        SyncLock classLocker
            If replacer Is Nothing OrElse replacerMandant IsNot man Then
                replacer = New RVBStringsMatchReplacer(man)
                replacerMandant = man
            End If

            Return replacer
        End SyncLock
    End Function


    ''' <summary>
    ''' Replaces every known placeholder in the expression with the configured designation. A
    ''' Nothing expression makes Regex.Replace throw ArgumentNullException.
    ''' </summary>
    Public Shared Function ReplaceBezRueckverfolgbarkeitPlatzhalter(man As Renlarex.OfficeLine.Engine.Mandant, expression As String) As String
        Return Instance(man).MultipleReplace(expression)
    End Function


End Class
