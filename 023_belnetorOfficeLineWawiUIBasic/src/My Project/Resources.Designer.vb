' The strongly typed resources of the folder (My.Resources) for My Project/Resources.resx: the texts the code names.
' The folder had the calls but neither the .resx nor this designer file.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Public Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.UI.Basic.Resources", GetType(Resources).Assembly)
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

        ''' <summary>Looks up a localized string similar to Die Lizenzprüfung für {0} ist fehlgeschlagen..</summary>
        Public ReadOnly Property errCheckLicenseFailed() As String
            Get
                Return ResourceManager.GetString("errCheckLicenseFailed", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Wert {0}: maximal {1} Zeichen zulässig..</summary>
        Friend ReadOnly Property errWertX0MaximalX1ZeichenZulaessig() As String
            Get
                Return ResourceManager.GetString("errWertX0MaximalX1ZeichenZulaessig", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Datensatz {0}: {1}.</summary>
        Friend ReadOnly Property recordText_X0__X1() As String
            Get
                Return ResourceManager.GetString("recordText_X0__X1", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Eigenschaft {0} für den Typ {1} wurde nicht gefunden..</summary>
        Friend ReadOnly Property errPropertyX0ForTypeX1NotFound() As String
            Get
                Return ResourceManager.GetString("errPropertyX0ForTypeX1NotFound", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Charge {0} anlegen fehlgeschlagen: {1}.</summary>
        Friend ReadOnly Property errCharge_X0_anlegen_fehlgeschlagen__X1() As String
            Get
                Return ResourceManager.GetString("errCharge_X0_anlegen_fehlgeschlagen__X1", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die angeforderte Ressource {0} ist durch Benutzer {1} gesperrt..</summary>
        Friend ReadOnly Property DieAngeforderteRessourceX0IstDurchBenutzerX1Gesperrt() As String
            Get
                Return ResourceManager.GetString("DieAngeforderteRessourceX0IstDurchBenutzerX1Gesperrt", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Schemainformationen der Datenbank ({0}) wurden geändert. Bitte starten Sie die Anwendung neu..</summary>
        Friend ReadOnly Property SchemainformationenDerDatenbankX0GeaendertNeustart() As String
            Get
                Return ResourceManager.GetString("SchemainformationenDerDatenbankX0GeaendertNeustart", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Importtabelle {0} ist übergelaufen..</summary>
        Friend ReadOnly Property errImportTableX0Overflow() As String
            Get
                Return ResourceManager.GetString("errImportTableX0Overflow", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Datei wird importiert.</summary>
        Friend ReadOnly Property Datei_wird_importiert() As String
            Get
                Return ResourceManager.GetString("Datei_wird_importiert", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to {0} von {1} Zeilen importiert.</summary>
        Friend ReadOnly Property X0__von__X1__Zeilen_importiert() As String
            Get
                Return ResourceManager.GetString("X0__von__X1__Zeilen_importiert", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
