' Extension methods for a single batch entry. Clone copies it. VerfallsdatumGet and FaBelIdGet
' read one column of the ELBELORChargen row that matches the client, the article and the entry's
' batch name. BestandGet passes the batch name to LagerIntegration to get the stock at one storage
' place.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Namespace Extensions
    Public Module ChargenEintrag
        <System.Runtime.CompilerServices.Extension()> _
        Public Function Clone(Of T As {Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, New})(ByVal aCharge As T) As T
            ' New T needs the New constraint. Only Charge, Menge and BestandsHandle are copied, so
            ' any other property of a derived type keeps its default on the copy.
            Dim res As New T
            res.Charge = aCharge.Charge
            res.Menge = aCharge.Menge
            res.BestandsHandle = aCharge.BestandsHandle
            Return res
        End Function

        <System.Runtime.CompilerServices.Extension> _
        Public Function VerfallsdatumGet(ByVal aCharge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, _
                                         ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                         ByVal artikel As String) As DateTime
            ' The filter picks the batch row by client id, article and batch name. Article and
            ' batch are passed through SqlStrings.ToSqlString before they go into the text.
            Dim condition As String = String.Format("Mandant = {0} AND Artikel = {1} AND Charge = {2}", _
                                                    man.Id, _
                                                    SqlStrings.ToSqlString(artikel), _
                                                    SqlStrings.ToSqlString(aCharge.Charge))

            ' The ReadUnCommitted table hint lets the read see rows that other transactions have
            ' not yet committed, and it does not wait on their locks.
            Return man.MainDevice.GenericConnection.Lookup.GetDateTime("Verfallsdatum", "ELBELORChargen WITH (ReadUnCommitted)", condition)
        End Function

        <System.Runtime.CompilerServices.Extension> _
        Public Function FaBelIdGet(ByVal aCharge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, _
                                   ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                   ByVal artikel As String) As Integer
            Dim condition As String = String.Format("Mandant = {0} AND Artikel = {1} AND Charge = {2}", _
                                                    man.Id, _
                                                    SqlStrings.ToSqlString(artikel), _
                                                    SqlStrings.ToSqlString(aCharge.Charge))
            ' Uses the same filter as the expiry date lookup but reads the integer column
            ' USER_FaBelID.
            Return man.MainDevice.GenericConnection.Lookup.GetInt32("USER_FaBelID", "ELBELORChargen WITH (ReadUnCommitted)", condition)
        End Function

        <System.Runtime.CompilerServices.Extension> _
        Public Function BestandGet(ByVal aCharge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, _
                                   ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                   ByVal artikel As String, _
                                   ByVal platzID As Integer) As Decimal
            ' The article and the storage place come from the caller; the entry supplies only its
            ' batch name.
            Dim bestand As Decimal = LagerIntegration.GetChargenBestand(man, artikel, aCharge.Charge, platzID)

            Return bestand
        End Function
    End Module
End Namespace
