' The strongly typed resources of the folder (My.Resources) for My Project/Resources.resx: the texts the code names.
' The folder had the calls but neither the .resx nor this designer file.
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
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.UI.Adressen.Resources", GetType(Resources).Assembly)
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

        ''' <summary>Looks up a localized string similar to Der Wert '{0}' für die Eigenschaft {1} ist nicht zulässig und wurde auf '{2}' geändert..</summary>
        Friend ReadOnly Property errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert() As String
            Get
                Return ResourceManager.GetString("errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Der Importmodus wird nicht unterstützt..</summary>
        Friend ReadOnly Property errImportmodusNichtUnterstuetzt() As String
            Get
                Return ResourceManager.GetString("errImportmodusNichtUnterstuetzt", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Der Wert '{0}' für die Eigenschaft {1} ist nicht zulässig..</summary>
        Friend ReadOnly Property errWertX0FuerEigenschaftX1NichtZulaessig() As String
            Get
                Return ResourceManager.GetString("errWertX0FuerEigenschaftX1NichtZulaessig", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Prüfung der Adresseigenschaften ist fehlgeschlagen..</summary>
        Friend ReadOnly Property errPruefungDerAdresseigenschaftenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("errPruefungDerAdresseigenschaftenFehlgeschlagen", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Adresse konnte nicht angelegt werden..</summary>
        Friend ReadOnly Property errAdresseAnlegenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("errAdresseAnlegenFehlgeschlagen", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Eigenschaft {0} konnte nicht gesetzt werden: {1}.</summary>
        Friend ReadOnly Property EigenschaftX0SetzenFehlgeschlagenX1() As String
            Get
                Return ResourceManager.GetString("EigenschaftX0SetzenFehlgeschlagenX1", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Adressdaten werden importiert.</summary>
        Friend ReadOnly Property statusAdressdatenWerdenImportiert() As String
            Get
                Return ResourceManager.GetString("statusAdressdatenWerdenImportiert", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Adressdaten werden gespeichert.</summary>
        Friend ReadOnly Property statusAdressdatenWerdenGespeichert() As String
            Get
                Return ResourceManager.GetString("statusAdressdatenWerdenGespeichert", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Lieferantennummer konnte nicht ermittelt werden..</summary>
        Friend ReadOnly Property errLieferantennummerKonnteNichtErmitteltWerden() As String
            Get
                Return ResourceManager.GetString("errLieferantennummerKonnteNichtErmitteltWerden", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Es ist keine Lieferantenvorlage zugeordnet..</summary>
        Friend ReadOnly Property errLieferantenVorlageNichtZugeordnet() As String
            Get
                Return ResourceManager.GetString("errLieferantenVorlageNichtZugeordnet", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Kundennummer konnte nicht ermittelt werden..</summary>
        Friend ReadOnly Property errKundennummerKonnteNichtErmitteltWerden() As String
            Get
                Return ResourceManager.GetString("errKundennummerKonnteNichtErmitteltWerden", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Es ist keine Kundenvorlage zugeordnet..</summary>
        Friend ReadOnly Property errKundenVorlageNichtZugeordnet() As String
            Get
                Return ResourceManager.GetString("errKundenVorlageNichtZugeordnet", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Der Import wurde abgebrochen, weil die Transaktion zurückgesetzt wird..</summary>
        Friend ReadOnly Property errImportCanceledByPendingRollback() As String
            Get
                Return ResourceManager.GetString("errImportCanceledByPendingRollback", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Lizenzprüfung für {0} ist fehlgeschlagen..</summary>
        Friend ReadOnly Property errCheckLicenseFailed() As String
            Get
                Return ResourceManager.GetString("errCheckLicenseFailed", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Adresseigenschaften konnten nicht importiert werden..</summary>
        Friend ReadOnly Property errAdresseigenschaftenImportierenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("errAdresseigenschaftenImportierenFehlgeschlagen", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Adresse des Lieferanten konnte nicht ermittelt werden..</summary>
        Friend ReadOnly Property errAdresseDesLieferantenKonnteNichtErmitteltWerden() As String
            Get
                Return ResourceManager.GetString("errAdresseDesLieferantenKonnteNichtErmitteltWerden", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Adresse des Kunden konnte nicht ermittelt werden..</summary>
        Friend ReadOnly Property errAdresseDesKundenKonnteNichtErmitteltWerden() As String
            Get
                Return ResourceManager.GetString("errAdresseDesKundenKonnteNichtErmitteltWerden", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Die Adresse der Bankverbindung konnte nicht ermittelt werden..</summary>
        Friend ReadOnly Property errAdresseDerBankverbindungKonnteNichtErmitteltWerden() As String
            Get
                Return ResourceManager.GetString("errAdresseDerBankverbindungKonnteNichtErmitteltWerden", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to {0} {1} ({2}) importiert/aktualisiert..</summary>
        Friend ReadOnly Property X0X1X2ImportiertAktualisiert() As String
            Get
                Return ResourceManager.GetString("X0X1X2ImportiertAktualisiert", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Der Kunde {0} verweist auf eine abweichende Adresse..</summary>
        Friend ReadOnly Property KundeX0VerweistAufEineAbweichendeAdresse() As String
            Get
                Return ResourceManager.GetString("KundeX0VerweistAufEineAbweichendeAdresse", resourceCulture)
            End Get
        End Property

        ''' <summary>Looks up a localized string similar to Der Lieferant {0} verweist auf eine abweichende Adresse..</summary>
        Friend ReadOnly Property LieferantX0VerweistAufEineAbweichendeAdres() As String
            Get
                Return ResourceManager.GetString("LieferantX0VerweistAufEineAbweichendeAdres", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
