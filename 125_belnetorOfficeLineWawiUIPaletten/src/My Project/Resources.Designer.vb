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
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.UI.Paletten.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property Err_Kommissionierlagerplatz_ermitteln() As String
            Get
                Return ResourceManager.GetString("Err_Kommissionierlagerplatz_ermitteln", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Importdatei_archivieren_fehlgeschlagen__X0() As String
            Get
                Return ResourceManager.GetString("Importdatei_archivieren_fehlgeschlagen__X0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Neue_Pos_zu_Versandeinheit_X0_hinzugefuegt() As String
            Get
                Return ResourceManager.GetString("Neue_Pos_zu_Versandeinheit_X0_hinzugefuegt", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VE_Eigenschaften_importieren_fehlgeschlagen__X0() As String
            Get
                Return ResourceManager.GetString("VE_Eigenschaften_importieren_fehlgeschlagen__X0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property VE_Pos_Eigenschaften_importieren_fehlgeschlagen__X0() As String
            Get
                Return ResourceManager.GetString("VE_Pos_Eigenschaften_importieren_fehlgeschlagen__X0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Versandeinheit_X0_erstellt() As String
            Get
                Return ResourceManager.GetString("Versandeinheit_X0_erstellt", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Versandeinheit_X0_wurde_importiert() As String
            Get
                Return ResourceManager.GetString("Versandeinheit_X0_wurde_importiert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property X0_von_X1_Records_importiert_X2() As String
            Get
                Return ResourceManager.GetString("X0_von_X1_Records_importiert_X2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errArtikelInitialisierenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("errArtikelInitialisierenFehlgeschlagen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errCheckLicenseFailed() As String
            Get
                Return ResourceManager.GetString("errCheckLicenseFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errNoMappingImplementedImportspalteX0() As String
            Get
                Return ResourceManager.GetString("errNoMappingImplementedImportspalteX0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errVersandeinheit_X0_bereits_vorhanden() As String
            Get
                Return ResourceManager.GetString("errVersandeinheit_X0_bereits_vorhanden", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errVersandeinheit_X0_importieren_fehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("errVersandeinheit_X0_importieren_fehlgeschlagen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property recordText_X0() As String
            Get
                Return ResourceManager.GetString("recordText_X0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property statusDatenWerdenImportiert() As String
            Get
                Return ResourceManager.GetString("statusDatenWerdenImportiert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property statusVorhandeneVersandeinheitenWerdenErmittelt() As String
            Get
                Return ResourceManager.GetString("statusVorhandeneVersandeinheitenWerdenErmittelt", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property status_X0_Datensaetze_werden_importiert() As String
            Get
                Return ResourceManager.GetString("status_X0_Datensaetze_werden_importiert", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
