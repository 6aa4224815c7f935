' Converts one document position into an MDE position for release, first converting its quantity
' type if needed. It then adds one MDE line for each bill-of-materials component beneath the main
' line. Any failed step throws an OfficeLineException, which aborts the whole release.
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.Shared.Data.Interfaces
Imports belnetor.Sage100.Integration.Telrirel

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

    ''' <summary>
    ''' mitSollChargen is passed unchanged to every conversion call for the position and its
    ''' components.
    ''' </summary>
    Private Sub ConvertAbfBelegPos2MdeBelegPosMain(ByVal pos As BelegPosition, mengeZuLiefern As Decimal, mdeMengeartBelegart As MdeEnum.MDE_MENGEART, ByVal mitSollChargen As Boolean)
        Try

            LoggerNLog.Info($"Freigabe Abf (ConvertAbfBelegPos2MdeBelegPosMain): BelPosID: {pos.Handle} mengeZuLiefern: {mengeZuLiefern}")

            ' Runs first, so every later step works on the position as prepared for
            ' mengeZuLiefern.
            prepareBelegPosition4AutoMenge(pos, mengeZuLiefern)

            ' Conversion is skipped when the document type accepts all quantity types
            ' (MDE_MENGEART_ALL) or the position already has the required one.
            If Not (mdeMengeartBelegart = MdeEnum.MDE_MENGEART.MDE_MENGEART_ALL) And Not (pos.Mengenart = mdeMengeartBelegart) Then

                If Not PosConvertMengeart(pos, mdeMengeartBelegart) Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Belegfreigabe abgebrochen.")

            End If

            Dim mdePos As MdeBelegPosition = Nothing
            ' Main conversion has no component, level 0 and no parent; the created position comes
            ' back through mdePos and becomes the parent of the component lines.
            If Not ConvertAbfBelegPos2MdeBelegPos(pos, Nothing, 0, mitSollChargen, Nothing, mdePos) Then _
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Belegfreigabe abgebrochen.")

            'Stücklisten zusätzlich einfügen
            If pos.Stuecklistentyp <> 0 Then

                LoggerNLog.Info($"Freigabe Abf (ConvertAbfBelegPos2MdeBelegPosMain): BelPosID: {pos.Handle} (Stücklisten zusätzlich einfügen)")

                If IsStuecklistenFreigabeRequired(pos) Then

                    ' Components are resolved only for items that are not production items.
                    If Not MdeBasicFunctions.IstFertigungsartikel(Man, pos.Artikelnummer) Then

                        LoggerNLog.Info($"Freigabe Abf (ConvertAbfBelegPos2MdeBelegPosMain): BelPosID: {pos.Handle} (Start Stücklisten auflösen)")

                        For Each abfSl As BelegStueckliste In pos.Stueckliste

                            LoggerNLog.Info($"Freigabe Abf (ConvertAbfBelegPos2MdeBelegPosMain): BelPosID: {pos.Handle}; BelPosStID: {abfSl.Handle}")

                            ' Each component is converted at level 1 under mdePos; passing Nothing
                            ' as the last argument means no new parent is returned.
                            If Not ConvertAbfBelegPos2MdeBelegPos(pos, abfSl, 1, mitSollChargen, mdePos, Nothing) Then _
                                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Belegfreigabe abgebrochen.")

                        Next

                        LoggerNLog.Info($"Freigabe Abf (ConvertAbfBelegPos2MdeBelegPosMain): BelPosID: {pos.Handle} (Ende Stücklisten auflösen)")


                    End If 'falls kein FA
                End If 'keine Stücklistenfreigabe erforderlich

            End If

        Catch ex As Exception
            ' Throw without an argument rethrows the exception with its original stack trace.
            Throw
        End Try
    End Sub


End Class
