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
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.UI.Belege.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property Importdatei_archivieren_fehlgeschlagen__X0() As String
            Get
                Return ResourceManager.GetString("Importdatei_archivieren_fehlgeschlagen__X0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MengeZuweisenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("MengeZuweisenFehlgeschlagen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property X0_von_X1_Records_importiert_X2() As String
            Get
                Return ResourceManager.GetString("X0_von_X1_Records_importiert_X2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errBelegempfaengerSearchFailed() As String
            Get
                Return ResourceManager.GetString("errBelegempfaengerSearchFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errCharge_X0_anlegen_fehlgeschlagen__X1() As String
            Get
                Return ResourceManager.GetString("errCharge_X0_anlegen_fehlgeschlagen__X1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errCheckLicenseFailed() As String
            Get
                Return ResourceManager.GetString("errCheckLicenseFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errCreateFilterFailed() As String
            Get
                Return ResourceManager.GetString("errCreateFilterFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errCreateMdeBelegFailed() As String
            Get
                Return ResourceManager.GetString("errCreateMdeBelegFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errImportCanceledByPendingRollback() As String
            Get
                Return ResourceManager.GetString("errImportCanceledByPendingRollback", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errInitPositionFailedX0() As String
            Get
                Return ResourceManager.GetString("errInitPositionFailedX0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errMDEBelegErzeugenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("errMDEBelegErzeugenFehlgeschlagen", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errMdeBelegSaveFailed() As String
            Get
                Return ResourceManager.GetString("errMdeBelegSaveFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errNoMappingImplementedImportspalteX0() As String
            Get
                Return ResourceManager.GetString("errNoMappingImplementedImportspalteX0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errPalPosSearchFailed() As String
            Get
                Return ResourceManager.GetString("errPalPosSearchFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property errUIRecordNotFound() As String
            Get
                Return ResourceManager.GetString("errUIRecordNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property statusBelegdatenWerdenImportiert() As String
            Get
                Return ResourceManager.GetString("statusBelegdatenWerdenImportiert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property statusMdeBelegeWerdenGespeichert() As String
            Get
                Return ResourceManager.GetString("statusMdeBelegeWerdenGespeichert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property status_X0_Datensaetze_werden_importiert() As String
            Get
                Return ResourceManager.GetString("status_X0_Datensaetze_werden_importiert", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
