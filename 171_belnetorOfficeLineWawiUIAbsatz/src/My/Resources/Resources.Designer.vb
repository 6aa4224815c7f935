Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.UI.Absatz.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property Absatzplaene() As String
            Get
                Return ResourceManager.GetString("Absatzplaene", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Absatzplan() As String
            Get
                Return ResourceManager.GetString("Absatzplan", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property defaultPlanBezeichnung1_X0() As String
            Get
                Return ResourceManager.GetString("defaultPlanBezeichnung1_X0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property defaultPlanMatchcode_X0() As String
            Get
                Return ResourceManager.GetString("defaultPlanMatchcode_X0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property defaultPlannummer_X0() As String
            Get
                Return ResourceManager.GetString("defaultPlannummer_X0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EigenschaftX0SetzenFehlgeschlagenX1() As String
            Get
                Return ResourceManager.GetString("EigenschaftX0SetzenFehlgeschlagenX1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errAbsatzplanAnlegenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("errAbsatzplanAnlegenFehlgeschlagen", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errAbsatzplanSpeichernFehlgeschlagen_X0() As String
            Get
                Return ResourceManager.GetString("errAbsatzplanSpeichernFehlgeschlagen_X0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errArtikelSearchFailed() As String
            Get
                Return ResourceManager.GetString("errArtikelSearchFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errBenutzerfelderAnlegenFehlgeschlagen() As String
            Get
                Return ResourceManager.GetString("errBenutzerfelderAnlegenFehlgeschlagen", resourceCulture)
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
        
        Friend ReadOnly Property errDatumAusSpaltentitel_X0() As String
            Get
                Return ResourceManager.GetString("errDatumAusSpaltentitel_X0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errEigenschaftX0ErmittelnFehlgeschlagen_X1() As String
            Get
                Return ResourceManager.GetString("errEigenschaftX0ErmittelnFehlgeschlagen_X1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errImportCanceledByPendingRollback() As String
            Get
                Return ResourceManager.GetString("errImportCanceledByPendingRollback", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errImportmodusNichtUnterstuetzt() As String
            Get
                Return ResourceManager.GetString("errImportmodusNichtUnterstuetzt", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errInitArtikelnummerX0Failed() As String
            Get
                Return ResourceManager.GetString("errInitArtikelnummerX0Failed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errInitPositionFailedX0() As String
            Get
                Return ResourceManager.GetString("errInitPositionFailedX0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errKundennummerKonnteNichtErmitteltWerden() As String
            Get
                Return ResourceManager.GetString("errKundennummerKonnteNichtErmitteltWerden", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errNoMappingDefinedImportspalteX0TypeX1() As String
            Get
                Return ResourceManager.GetString("errNoMappingDefinedImportspalteX0TypeX1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errNoMappingImplementedImportspalteX0() As String
            Get
                Return ResourceManager.GetString("errNoMappingImplementedImportspalteX0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errPropertyX0ForTypeX1NotFound() As String
            Get
                Return ResourceManager.GetString("errPropertyX0ForTypeX1NotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errWertX0FuerEigenschaftX1NichtZulaessig() As String
            Get
                Return ResourceManager.GetString("errWertX0FuerEigenschaftX1NichtZulaessig", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert() As String
            Get
                Return ResourceManager.GetString("errWertX0FuerEigenschaftX1NichtZulaessigAufX2Geaendert", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property statusAbsatzplandatenWerdenGespeichert() As String
            Get
                Return ResourceManager.GetString("statusAbsatzplandatenWerdenGespeichert", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property statusAbsatzplandatenWerdenImportiert() As String
            Get
                Return ResourceManager.GetString("statusAbsatzplandatenWerdenImportiert", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property X0X1X2ImportiertAktualisiert() As String
            Get
                Return ResourceManager.GetString("X0X1X2ImportiertAktualisiert", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
