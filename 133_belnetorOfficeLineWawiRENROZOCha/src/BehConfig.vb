' Exposes one Mandant's settings, read from its property manager under fixed property ids: export
' and import paths, upload and proxy credentials, and boolean switches. Every setting property
' reads the store again on each access, so changes show up without creating a new instance.
' MandantAdresse is the exception: it keeps the address once it has been found. The two passwords
' come from the all-users property store and pass through Encryptor.Decrypt. The other values use
' GetValue and ConversionHelper.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools

Public Class BehConfig

    ''' <summary>
    ''' Property ids under which the settings are stored; changing an id makes the matching property
    ''' read a different setting.
    ''' </summary>
    Private Const man_prop_exportPath As Integer = 250203837
    Private Const man_prop_importPath As Integer = 250203838
    Private Const man_prop_AutoUploadUser As Integer = 250203848
    Private Const man_prop_AutoUploadPass As Integer = 250203849

    Private Const man_prop_proxyAdress As Integer = 250203850
    Private Const man_prop_proxyUser As Integer = 250203851
    Private Const man_prop_proxyPass As Integer = 250203852

    Private Const man_prop_ignoreOptionalAttr As Integer = 250203853
    Private Const man_prop_mergeAttr As Integer = 250203859

    Private Const man_prop_aufzucht As Integer = 250203854
    Private Const man_prop_schlachtung As Integer = 250203855
    Private Const man_prop_zerlegung As Integer = 250203856
    Private Const man_prop_vorverarbeitung As Integer = 250203857
    Private Const man_prop_verarbeitung As Integer = 250203858

    ''' <summary>
    ''' Every property reads through this Mandant, set once in the constructor.
    ''' </summary>
    Private _man As Mandant

    Public Sub New(ByVal man As Mandant)
        Me._man = man
    End Sub

    Public ReadOnly Property ExportPath() As String
        Get
            Return ConversionHelper.ToString(_man.PropertyManager.GetValue(man_prop_exportPath))
        End Get
    End Property

    Public ReadOnly Property ImportPath() As String
        Get
            Return ConversionHelper.ToString(_man.PropertyManager.GetValue(man_prop_importPath))
        End Get
    End Property

    Public ReadOnly Property AutoUploadUser() As String
        Get
            Return ConversionHelper.ToString(_man.PropertyManager.GetValue(man_prop_AutoUploadUser))
        End Get
    End Property

    Public ReadOnly Property AutoUploadPass() As String
        Get
            ' Unlike the plain settings, this reads a string from PropertiesAllUsers and decrypts
            ' it, so the stored value is expected in encrypted form.
            Return Encryptor.Decrypt(_man.PropertyManager.PropertiesAllUsers.GetString(man_prop_AutoUploadPass))
        End Get
    End Property

    Public ReadOnly Property proxyAdress() As String
        Get
            Return ConversionHelper.ToString(_man.PropertyManager.GetValue(man_prop_proxyAdress))
        End Get
    End Property

    Public ReadOnly Property proxyUser() As String
        Get
            Return ConversionHelper.ToString(_man.PropertyManager.GetValue(man_prop_proxyUser))
        End Get
    End Property

    Public ReadOnly Property proxyPass() As String
        Get
            ' Read and decrypted the same way as AutoUploadPass.
            Return Encryptor.Decrypt(_man.PropertyManager.PropertiesAllUsers.GetString(man_prop_proxyPass))
        End Get
    End Property

    Public ReadOnly Property ignoreOptionalAttr() As Boolean
        Get
            ' Boolean settings are converted with ConversionHelper.ToBoolean, each time the
            ' property is read.
            Return ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(man_prop_ignoreOptionalAttr))
        End Get
    End Property

    Public ReadOnly Property mergeAttr() As Boolean
        Get
            Return ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(man_prop_mergeAttr))
        End Get
    End Property

    ''' <summary>
    ''' These five switches follow the same pattern, one property id each.
    ''' </summary>
    Public ReadOnly Property aufzucht() As Boolean
        Get
            Return ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(man_prop_aufzucht))
        End Get
    End Property

    Public ReadOnly Property schlachtung() As Boolean
        Get
            Return ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(man_prop_schlachtung))
        End Get
    End Property

    Public ReadOnly Property zerlegung() As Boolean
        Get
            Return ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(man_prop_zerlegung))
        End Get
    End Property

    Public ReadOnly Property vorverarbeitung() As Boolean
        Get
            Return ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(man_prop_vorverarbeitung))
        End Get
    End Property

    Public ReadOnly Property verarbeitung() As Boolean
        Get
            Return ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(man_prop_verarbeitung))
        End Get
    End Property

    ''' <summary>
    ''' Filled on the first successful lookup and reused afterwards for the lifetime of this
    ''' instance.
    ''' </summary>
    Private _mandantAdresse As Renlarex.OfficeLine.Data.Entities.Main.AdressenItem
    Public ReadOnly Property MandantAdresse() As Renlarex.OfficeLine.Data.Entities.Main.AdressenItem
        Get
            ' The lookup runs only while nothing is cached. A missing address reference, or a
            ' Nothing from the address lookup, leaves the field empty, so the next access tries
            ' again.
            If _mandantAdresse Is Nothing Then
                Dim parameters As New QueryParameterList
                ' The reference row is found by this Mandant's Id, Verweis "Mandant" and Kategorie
                ' 1.
                parameters.AddClauseParameter("Mandant", _man.Id)
                parameters.AddClauseParameter("Verweis", "Mandant")
                parameters.AddClauseParameter("Kategorie", 1)

                Dim adrVerweis = _man.MainDevice.Entities.Adressenverweise.GetItem(parameters)
                If adrVerweis Is Nothing Then Return Nothing
                ' Loads the address whose id the reference row holds, for this Mandant.
                _mandantAdresse = _man.MainDevice.Entities.Adressen.GetItem(adrVerweis.Adresse, _man.Id, True)
            End If
            Return _mandantAdresse
        End Get
    End Property

End Class
