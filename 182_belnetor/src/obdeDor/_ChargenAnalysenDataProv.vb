' Declares a COM-imported interface, identified by its GUID, with one function that returns an
' integer from tenant, article, characteristic and interval arguments.
Imports System.Runtime.InteropServices
Namespace obdeDor
''' <summary>
''' The GUID must match the COM interface's ID, or casting a COM object to this interface fails.
''' </summary>
<ComImport()> _
<Guid("A39D25C0-B32A-4EB1-92C2-D737C2A468B0")> _
Public Interface _ChargenAnalysenDataProv
  Function AnzahlAnalysenImIntervallZeitraum(ByVal man As OLSysIInterop90.Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal merkmalId As Integer, ByVal intervallAnzahl As Integer, ByVal intervallModus As AnalyseIntervallModus) As Integer
End Interface
End Namespace
