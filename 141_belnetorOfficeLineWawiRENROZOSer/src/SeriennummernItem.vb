' Extends the base serial number item with typed properties for the RENROZO user fields, each
' backed by a UserDefinedProperty slot named by a UserFields constant. Every getter converts the
' stored object through ConversionHelper and every setter writes back to the same slot, so these
' properties keep no state of their own and stay in step with the base item's user properties. One
' constructor builds a new item from its key through the base class. The other copies a loaded
' base item. IstFreigegeben is the only property that tells an empty field apart from a stored
' value.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' A serial number with the RENROZO user fields (UserFields) as properties: shift, order, machine,
''' creation and release.
''' </summary>
Public Class SeriennummernItem
    Inherits belnetor.OfficeLine.Erweiterungen.Seriennummern.SeriennummernItem

    ''' <summary>
    ''' Passes the company and the key straight to the base constructor; every user field starts as
    ''' the base class leaves it.
    ''' </summary>
    Public Sub New(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String)
        MyBase.New(man, artikelnummer, auspraegungId, seriennummer)
    End Sub

    ''' <summary>
    ''' Copies key, data and user fields of a loaded serial number.
    ''' </summary>
    Public Sub New(ByVal item As belnetor.OfficeLine.Erweiterungen.Seriennummern.SeriennummernItem)
        ' The base constructor reads key, UserProperties and SeriennummerMitArtikelVarianten from
        ' item before CopyTo runs, so a Nothing item fails here with a NullReferenceException
        ' rather than an ArgumentNullException.
        MyBase.New(item.Artikelnummer, item.AuspraegungID, item.Seriennummer, item.UserProperties, item.SeriennummerMitArtikelVarianten)
        item.CopyTo(Me, True, False)
    End Sub

    ''' <summary>
    ''' Each getter and setter pair must name the same UserFields key; changing the key in only one
    ''' accessor makes a written value unreadable through the property.
    ''' </summary>
    Public Property SchichtID As Integer
        Get
            Return ConversionHelper.ToInt32(UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_SCHICHTID))
        End Get
        Set(value As Integer)
            UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_SCHICHTID) = value
        End Set
    End Property

    Public Property Schichtnummer As String
        Get
            Return ConversionHelper.ToString(UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_SCHICHTNUMMER))
        End Get
        Set(value As String)
            UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_SCHICHTNUMMER) = value
        End Set
    End Property

    Public Property FaBelID As Integer
        Get
            Return ConversionHelper.ToInt32(UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_FAID))
        End Get
        Set(value As Integer)
            UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_FAID) = value
        End Set
    End Property

    Public Property MaschinenNr As String
        Get
            Return ConversionHelper.ToString(UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_MASCHINENNR))
        End Get
        Set(value As String)
            UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_MASCHINENNR) = value
        End Set
    End Property

    Public Property ErstelltDatum As DateTime
        Get
            Return ConversionHelper.ToDateTime(UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_ERSTELLT_DATUM))
        End Get
        Set(value As DateTime)
            UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_ERSTELLT_DATUM) = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing while the field holds no value.
    ''' </summary>
    Public Property IstFreigegeben As Boolean?
        Get
            ' The raw object is read once, so the empty test and the conversion work on the same
            ' value.
            Dim value As Object = UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_FREIGABE)
            If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
            Return ConversionHelper.ToBoolean(value)
        End Get
        Set(value As Boolean?)
            ' Nothing is stored as DBNull.Value, which the getter maps back to Nothing: setting
            ' Nothing and reading gives Nothing, setting False and reading gives False.
            If value.HasValue Then
                UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_FREIGABE) = value.Value
            Else
                UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_FREIGABE) = DBNull.Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting IstFreigegeben does not touch Freigabedatum or FreigegebenVon; callers set the
    ''' release date and the releasing user separately.
    ''' </summary>
    Public Property Freigabedatum As DateTime
        Get
            Return ConversionHelper.ToDateTime(UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_FREIGABE_DATUM))
        End Get
        Set(value As DateTime)
            UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_FREIGABE_DATUM) = value
        End Set
    End Property

    Public Property FreigegebenVon As String
        Get
            Return ConversionHelper.ToString(UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_FREIGEGEBEN_VON))
        End Get
        Set(value As String)
            UserDefinedProperty(UserFields.USERFIELD_SERIENNUMMERN_FREIGEGEBEN_VON) = value
        End Set
    End Property

End Class
