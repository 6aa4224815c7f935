using Renlarex.Shared.ReportViewerControl;

namespace belnetor.Sage100.Integration.Print
{
    /// <summary>
    /// Dient zur Durchführung des Exportes über den Presenter, da im VM der Dateiname aber Email erwartet wird.
    /// </summary>
    public class ExportEngine
    {
        public ReportViewerViewModel ViewModel { get; set; }
        public string FullFilename { get; set; }
        /// <summary>
        /// Subscribes at construction; the handler stays attached as long as the view model lives.
        /// </summary>
        public ExportEngine(ReportViewerViewModel viewModel, string fullFilename)
        {
            ViewModel = viewModel;
            FullFilename = fullFilename;
			ViewModel.OnSendEmail += VmOnSendEmail;

		}

        /// <summary>
        /// Every send request exports to the fixed file name instead of building an email.
        /// </summary>
        private void VmOnSendEmail(object? sender, SendEMailEventArgs e)
        {
            Logging.TraceLog.LogVerbose($"Exportiere Datei nach: {this.FullFilename}");
            ViewModel.Export(this.FullFilename);
        }
    }
}
