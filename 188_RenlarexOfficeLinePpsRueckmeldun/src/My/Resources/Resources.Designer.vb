' The texts of the feedback engine (Resources.resx); a ...Format entry is a function that fills the text's
' placeholders with its arguments.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Public Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Renlarex.OfficeLine.Pps.RueckmeldungEngine.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Public Property Culture() As Global.System.Globalization.CultureInfo

        Public Function ErrorFaEndedFormat(ByVal arg0 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorFaEndedFormat", Culture), arg0)
        End Function

        Public Function ErrorFaInaktivFormat(ByVal arg0 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorFaInaktivFormat", Culture), arg0)
        End Function

        Public ReadOnly Property ErrorFertigmeldungCreate() As String
            Get
                Return ResourceManager.GetString("ErrorFertigmeldungCreate", Culture)
            End Get
        End Property

        Public ReadOnly Property ErrorGARRITIX() As String
            Get
                Return ResourceManager.GetString("ErrorGARRITIX", Culture)
            End Get
        End Property

        Public Function ErrorLagerbuchungFormat(ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorLagerbuchungFormat", Culture), arg0, arg1, arg2)
        End Function

        Public Function ErrorLagerzugangUndoFormat(ByVal arg0 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorLagerzugangUndoFormat", Culture), arg0)
        End Function

        Public Function ErrorMissingMandantFormat(ByVal arg0 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorMissingMandantFormat", Culture), arg0)
        End Function

        Public Function ErrorMissingRueckmeldungTypFormat(ByVal arg0 As Object, ByVal arg1 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorMissingRueckmeldungTypFormat", Culture), arg0, arg1)
        End Function

        Public Function ErrorPositionNoLagerFormat(ByVal arg0 As Object, ByVal arg1 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorPositionNoLagerFormat", Culture), arg0, arg1)
        End Function

        Public ReadOnly Property ErrorRuckmeldungId0Ungueltig() As String
            Get
                Return ResourceManager.GetString("ErrorRuckmeldungId0Ungueltig", Culture)
            End Get
        End Property

        Public ReadOnly Property ErrorRueckmeldungABUndMAFehlt() As String
            Get
                Return ResourceManager.GetString("ErrorRueckmeldungABUndMAFehlt", Culture)
            End Get
        End Property

        Public ReadOnly Property ErrorRueckmeldungArbeitsplatzCreate() As String
            Get
                Return ResourceManager.GetString("ErrorRueckmeldungArbeitsplatzCreate", Culture)
            End Get
        End Property

        Public ReadOnly Property ErrorRueckmeldungArbeitsplatzRuesten() As String
            Get
                Return ResourceManager.GetString("ErrorRueckmeldungArbeitsplatzRuesten", Culture)
            End Get
        End Property

        Public ReadOnly Property ErrorRueckmeldungArtikelFehlt() As String
            Get
                Return ResourceManager.GetString("ErrorRueckmeldungArtikelFehlt", Culture)
            End Get
        End Property

        Public ReadOnly Property ErrorRueckmeldungBelegFehlt() As String
            Get
                Return ResourceManager.GetString("ErrorRueckmeldungBelegFehlt", Culture)
            End Get
        End Property

        Public Function ErrorRueckmeldungDeleteFormat(ByVal arg0 As Object, ByVal arg1 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorRueckmeldungDeleteFormat", Culture), arg0, arg1)
        End Function

        Public ReadOnly Property ErrorRueckmeldungMaterialCreate() As String
            Get
                Return ResourceManager.GetString("ErrorRueckmeldungMaterialCreate", Culture)
            End Get
        End Property

        Public Function ErrorRueckmeldungSaveFormat(ByVal arg0 As Object, ByVal arg1 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorRueckmeldungSaveFormat", Culture), arg0, arg1)
        End Function

        Public ReadOnly Property ErrorSammelrueckmeldungCreate() As String
            Get
                Return ResourceManager.GetString("ErrorSammelrueckmeldungCreate", Culture)
            End Get
        End Property

        Public Function ErrorTransactionRollbackFormat(ByVal arg0 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("ErrorTransactionRollbackFormat", Culture), arg0)
        End Function

        Public ReadOnly Property LagerplatzKeiner() As String
            Get
                Return ResourceManager.GetString("LagerplatzKeiner", Culture)
            End Get
        End Property

        Public ReadOnly Property LagerplatzeDiverse() As String
            Get
                Return ResourceManager.GetString("LagerplatzeDiverse", Culture)
            End Get
        End Property

        Public ReadOnly Property MessageEntnahme() As String
            Get
                Return ResourceManager.GetString("MessageEntnahme", Culture)
            End Get
        End Property

        Public ReadOnly Property MessageNo() As String
            Get
                Return ResourceManager.GetString("MessageNo", Culture)
            End Get
        End Property

        Public ReadOnly Property MessageRueckmeldungenProcess() As String
            Get
                Return ResourceManager.GetString("MessageRueckmeldungenProcess", Culture)
            End Get
        End Property

        Public ReadOnly Property MessageSammelrueckmeldung() As String
            Get
                Return ResourceManager.GetString("MessageSammelrueckmeldung", Culture)
            End Get
        End Property

        Public ReadOnly Property MessageYes() As String
            Get
                Return ResourceManager.GetString("MessageYes", Culture)
            End Get
        End Property

        Public ReadOnly Property MessageZugang() As String
            Get
                Return ResourceManager.GetString("MessageZugang", Culture)
            End Get
        End Property

        Public ReadOnly Property WarningBelegungen() As String
            Get
                Return ResourceManager.GetString("WarningBelegungen", Culture)
            End Get
        End Property

        Public Function WarningNotExistsKapStelleFormat(ByVal arg0 As Object, ByVal arg1 As Object) As String
            Return String.Format(Culture, ResourceManager.GetString("WarningNotExistsKapStelleFormat", Culture), arg0, arg1)
        End Function

        Public ReadOnly Property WarningSnZuordnungUnvollstaendig() As String
            Get
                Return ResourceManager.GetString("WarningSnZuordnungUnvollstaendig", Culture)
            End Get
        End Property

    End Module

End Namespace
