Imports System.Runtime.InteropServices
Imports abaIChargenGeneral90

Namespace obdeDor
''' <summary>
''' The Guid and member order must match the COM implementation. Regions do not affect slot order,
''' but moving members between them does.
''' </summary>
<ComImport()>
<Guid("B993AAA9-FA78-4B7C-8F11-736E1D4DDE98")>
Public Interface _ChargenDataProvider
#Region "Sollchargen aus Belegen"
  ''' <summary>
  ''' Mit dieser Funktion können Sie aus einem Fertigungsauftragsbeleg die (noch fehlenden) Sollchargen holen.
  ''' </summary>
  ''' <param name="man">Das Mandantenobjekt, mit dem Sie die Funktionen ausführen</param>
  ''' <param name="FaBelegPosition">Die Fertigungsauftragspositions-Klasse, bei der Sie die noch nicht zugeordneten Chargen der Sollartikel- bzw. Material-Positionen erhalten wollen</param>
  ''' <returns>Ein abaSollChargen-Objekt, das alle noch nicht zugeordneten Chargen samt Menge enthält</returns>
  Function GetSollchargenFromFaBelegPosition(ByVal man As OLSysIInterop90.Mandant, ByVal FaBelegPosition As OLPpsIFa90.FaBelegPosition) As abaSollChargen
#End Region
#Region "Chargenanalysen"
  ''' <summary>
  ''' Keyed by production-order document ID and returns one String. The sibling below queries by
  ''' article, variant and batch instead.
  ''' </summary>
  Function ChargenEinsatzKostenSelectByFaBelID(ByVal man As OLSysIInterop90.Mandant, ByVal lFaBelID As Integer) As String

  ''' <summary>
  ''' Mit dieser Funktion erhalten Sie ein ChargenanalysenArray zum Artikel/Charge, die in einem Fertigungsauftrag verbraucht/hergestellt wurden.
  ''' </summary>
  ''' <param name="man">Das Mandantenobjekt, mit dem Sie die Funktionen ausführen</param>
  ''' <param name="sArtikelnummer">Der Sollartikel-Artikel, dessen Chargenanalysenwerte des Merkmals Sie erhalten wollen. </param>
  ''' <param name="lAuspraegungId">Die Ausprägung des Sollartikels.</param>
  ''' <param name="sCharge">Die Charge des Sollartikels, deren Analysenwert Sie erhalten wollen. </param>
  ''' <returns>Ein string-Array mit den Daten der Chargenanalyse der zugeordneten Chargen. 
  ''' Jeder Wert ist mit Semikolons (commata) getrennt</returns>
  ''' <remarks>Der Rückgabestring enthält folgende Werte:
  '''  Chargennummer;Verbrauch/Herstellmenge;Gruppe 1;Wert 1;Gruppe 2;Wert2; ...
  ''' </remarks>
  Function ChargenEinsatzKostenSelectByArtikelnummerCharge(ByVal man As OLSysIInterop90.Mandant, ByVal sArtikelnummer As String, ByVal lAuspraegungId As Integer, ByVal sCharge As String) As String
#End Region
End Interface
End Namespace
