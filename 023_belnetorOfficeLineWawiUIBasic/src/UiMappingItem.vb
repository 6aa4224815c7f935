' Holds one row of an import mapping, exposed only through read-only properties: the import
' column, the target class and field it feeds, display and required flags, alternative fields and
' a comma-separated option list. Values come either from the full constructor or from Read, which
' fills every field from named reader columns.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class UiMappingItem
    Implements IUiMappingItem

    Private _importSpalte As String
    Private _zielKlasse As String
    Private _zielFeld As String
    Private _beschreibung As String
    Private _sichtbar As Boolean
    Private _pflichtfeld As Boolean
    Private _alternativFelder As String
    Private _optionen As String

    ''' <summary>
    ''' Creates an empty item that Read then fills.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets all eight fields at once. None of them is validated, so Nothing strings stay Nothing.
    ''' </summary>
    Public Sub New(importSpalte As String, zielKlasse As String, zielFeld As String, beschreibung As String, sichtbar As Boolean, pflichtfeld As Boolean, alternativFelder As String, optionen As String)
        Me.New()
        _importSpalte = importSpalte
        _zielKlasse = zielKlasse
        _zielFeld = zielFeld
        _beschreibung = beschreibung
        _sichtbar = sichtbar
        _pflichtfeld = pflichtfeld
        _alternativFelder = alternativFelder
        _optionen = optionen
    End Sub

    Public ReadOnly Property ImportSpalte As String Implements IUiMappingItem.ImportSpalte
        Get
            Return _importSpalte
        End Get
    End Property

    Public ReadOnly Property ZielKlasse As String Implements IUiMappingItem.ZielKlasse
        Get
            Return _zielKlasse
        End Get
    End Property

    Public ReadOnly Property ZielFeld As String Implements IUiMappingItem.ZielFeld
        Get
            Return _zielFeld
        End Get
    End Property

    Public ReadOnly Property Beschreibung As String Implements IUiMappingItem.Beschreibung
        Get
            Return _beschreibung
        End Get
    End Property

    Public ReadOnly Property Sichtbar As Boolean Implements IUiMappingItem.Sichtbar
        Get
            Return _sichtbar
        End Get
    End Property

    Public ReadOnly Property Pflichtfeld As Boolean Implements IUiMappingItem.Pflichtfeld
        Get
            Return _pflichtfeld
        End Get
    End Property

    Public ReadOnly Property AlternativFelder As String Implements IUiMappingItem.AlternativFelder
        Get
            Return _alternativFelder
        End Get
    End Property

    ''' <summary>
    ''' Holds comma-separated option tokens that UiMapping.GetImportSpalte compares against a
    ''' requested option.
    ''' </summary>
    Public ReadOnly Property Optionen As String Implements IUiMappingItem.Optionen
        Get
            Return _optionen
        End Get
    End Property

    ''' <summary>
    ''' Overwrites every field from columns with these exact names, and is Overridable so a derived
    ''' item can read more. Call it before adding the item to a UiMapping, because the collection
    ''' takes the item's key from ImportSpalte when it is added and does not refresh it afterwards.
    ''' </summary>
    Public Overridable Sub Read(man As Mandant, reader As IGenericReader) Implements IUiMappingItem.Read
        _importSpalte = reader.GetString("ImportSpalte")
        _zielKlasse = reader.GetString("ZielKlasse")
        _zielFeld = reader.GetString("ZielFeld")
        _beschreibung = reader.GetString("Beschreibung")
        _sichtbar = reader.GetBoolean("Sichtbar")
        _pflichtfeld = reader.GetBoolean("Pflichtfeld")
        _alternativFelder = reader.GetString("AlternativFelder")
        _optionen = reader.GetString("Optionen")
    End Sub

End Class
