' Reads the user's settings for the current client year and the application date, passing the
' current year or today's date as the third argument to the configuration query. It also passes
' through the common debug-mode flag.
Imports Renlarex.Core.Tools
Imports Renlarex.Settings.OfficeLine.ConfigurationService.ConfigurationAccess
Imports Renlarex.Settings.OfficeLine.ConfigurationService

Namespace Helper
#Region "Klasse: UiTools"
    Public Class UiTools

        ''' <summary>
        ''' Das Mandantenjahr
        ''' </summary>
        Public Shared ReadOnly Property ManJahr() As Short
            Get
                Return ConversionHelper.ToInt16(CurrentUserConfig.QueryValue(String.Empty, "ELBELORManJahr", Date.Now.Year, "Abf"))
            End Get
        End Property

        Private Const _appPropertyDate As String = "ELBELORDate"
        ''' <summary>
        ''' Das Applikationsdatum
        ''' </summary>
        Public Shared ReadOnly Property AppDate() As DateTime
            Get
                Dim app As String = CurrentUserConfig.QueryValue("Abf", _appPropertyDate, Date.Today).ToString()
                ' When the stored text equals today's date as text, today is returned directly and
                ' no parsing is done.
                If app = Date.Today.ToString Then Return Date.Today
                ' Parses with the current culture, so a stored date in another culture's format
                ' can throw a FormatException.
                Return DateTime.Parse(app, System.Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property


        Public Shared Function IsDebugMode() As Boolean
            Return CommonSettings.IsDebugMode
        End Function

    End Class
#End Region


End Namespace
