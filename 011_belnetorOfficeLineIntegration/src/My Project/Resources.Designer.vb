' The strongly typed resources of the folder (My.Resources) for My Project/Resources.resx: the message texts the
' code names. The folder had the calls but neither the .resx nor this designer file.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Integration.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>Looks up a localized string similar to Colli {0} nicht gefunden.</summary>
        Friend ReadOnly Property ErrColliNotFound() As String
            Get
                Return ResourceManager.GetString("ErrColliNotFound", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Artikel {0} nicht gefunden.</summary>
        Friend ReadOnly Property ErrorArtikelNotFound() As String
            Get
                Return ResourceManager.GetString("ErrorArtikelNotFound", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Charge {0} ist nicht vorhanden oder die Menge reicht nicht.</summary>
        Friend ReadOnly Property ErrorChargeNotExistsOrNotEnough() As String
            Get
                Return ResourceManager.GetString("ErrorChargeNotExistsOrNotEnough", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Charge {0} nicht gefunden.</summary>
        Friend ReadOnly Property ErrorChargeNotFound() As String
            Get
                Return ResourceManager.GetString("ErrorChargeNotFound", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Rückmeldung konnte nicht erstellt werden: {0}</summary>
        Friend ReadOnly Property ErrorCreateRueckmeldung() As String
            Get
                Return ResourceManager.GetString("ErrorCreateRueckmeldung", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Der Herkunftslagerplatz fehlt oder ist ungültig.</summary>
        Friend ReadOnly Property ErrorHerkunftsLagerPlatzInvalid() As String
            Get
                Return ResourceManager.GetString("ErrorHerkunftsLagerPlatzInvalid", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Lagerposition {0} ist nicht vorhanden.</summary>
        Friend ReadOnly Property ErrorLagerPosNotExists() As String
            Get
                Return ResourceManager.GetString("ErrorLagerPosNotExists", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Lagerplatz {0} ist ungültig.</summary>
        Friend ReadOnly Property ErrorLagerplatz() As String
            Get
                Return ResourceManager.GetString("ErrorLagerplatz", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to {0} wird gerade von einem anderen Benutzer bearbeitet.</summary>
        Friend ReadOnly Property ErrorLockedByClient() As String
            Get
                Return ResourceManager.GetString("ErrorLockedByClient", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to {0} {1} konnte nicht geladen werden.</summary>
        Friend ReadOnly Property ErrorObjectInit() As String
            Get
                Return ResourceManager.GetString("ErrorObjectInit", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Seriennummer {0} ist bereits vorhanden.</summary>
        Friend ReadOnly Property ErrorSerienNrAlreadyExists() As String
            Get
                Return ResourceManager.GetString("ErrorSerienNrAlreadyExists", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Seriennummer {0} nicht gefunden.</summary>
        Friend ReadOnly Property ErrorSerienNrNotFound() As String
            Get
                Return ResourceManager.GetString("ErrorSerienNrNotFound", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Der Ziellagerplatz fehlt oder ist ungültig.</summary>
        Friend ReadOnly Property ErrorZielLagerPlatzInvalid() As String
            Get
                Return ResourceManager.GetString("ErrorZielLagerPlatzInvalid", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Automatische Fertigmeldung für Fertigungsauftrag {0}</summary>
        Friend ReadOnly Property MessageAutoFertigmeldung() As String
            Get
                Return ResourceManager.GetString("MessageAutoFertigmeldung", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Menge für Stücklistenartikel {0} ungültig.</summary>
        Friend ReadOnly Property errMengeFuerStuecklistenartikelX0Ungueltig() As String
            Get
                Return ResourceManager.GetString("errMengeFuerStuecklistenartikelX0Ungueltig", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Position {0}: {1}</summary>
        Friend ReadOnly Property errPosMeldung() As String
            Get
                Return ResourceManager.GetString("errPosMeldung", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
