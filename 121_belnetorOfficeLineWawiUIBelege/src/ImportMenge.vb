' Holds one imported quantity line (unit, quantity or base quantity, batch, serial number) and
' turns it into a stock position with article data for a given storage place. The UI unit is used
' to convert between quantity and base quantity.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Core.Tools

Public Class ImportMenge

    Public Property Mengenart() As ArtikelMengenart?
    Public Property Menge() As Decimal?
    Public Property MengeBasis() As Decimal?
    Public Property Charge() As String = Nothing
    Public Property Seriennummer() As String = Nothing

    Public Function ToLagerpos(man As Mandant, artHelper As ArtikelHelperOL, lagerplatzId As Integer,
     uiMengeart As ArtikelMengenart) As LagerPositionWithArtikel

        Dim lagerPos As LagerPositionWithArtikel = Nothing
        Try
            'Me.LocationName als Platzbez braucht man hier nicht, denn diese Funktion wird nur finden, wenn der Platzname als exakter Platz gefunden wurde.
            lagerPos = artHelper.ToLagerPositionWithArtikelnummer(0D, lagerplatzId)

            ' An empty short label becomes "*" when the position has no place handle (0);
            ' otherwise the storage label for that handle is looked up.
            If Info.IsNullOrEmpty(lagerPos.Kurzbezeichnung) Then
                If lagerPos.PlatzHandle = 0 Then
                    lagerPos.Kurzbezeichnung = "*"
                Else
                    lagerPos.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, lagerPos.PlatzHandle)
                End If
            End If

            ' When both values are set, Menge wins: MengeBasis is set first and then overwritten
            ' by the conversion from Menge. Example: MengeBasis 10 and Menge 2 give Menge 2 and
            ' MengeBasis converted from 2 in uiMengeart.
            If _mengeBasis IsNot Nothing Then
                lagerPos.MengeBasis = _mengeBasis.Value
                lagerPos.Menge = artHelper.GetMenge(lagerPos.MengeBasis, uiMengeart)
            End If
            If _menge IsNot Nothing Then
                lagerPos.Menge = _menge.Value
                lagerPos.MengeBasis = artHelper.GetMengeBasis(lagerPos.Menge, uiMengeart)
            End If

            ' Empty collections are created so the Add calls below and later callers never meet
            ' Nothing.
            If lagerPos.ChargenCollection Is Nothing Then
                lagerPos.ChargenCollection = New ChargenEintragCollection()
            End If
            If Charge IsNot Nothing AndAlso Not Info.IsNullOrEmpty(Charge) Then
                ' The batch entry gets the position's base quantity, which was settled above.
                Dim chargenEintrag As New Charge With {
                    .Charge = Me.Charge,
                    .Menge = lagerPos.MengeBasis
                }
                lagerPos.ChargenCollection.Add(chargenEintrag)
                chargenEintrag = Nothing
            End If

            If lagerPos.SeriennummernEintraege Is Nothing Then
                lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection()
            End If
            If Seriennummer IsNot Nothing AndAlso Not Info.IsNullOrEmpty(Seriennummer) Then
                ' The serial number entry carries only the number, with no quantity.
                Dim seriennummerEintrag As New Seriennummer With {
                    .Seriennummer = Me.Seriennummer
                }
                lagerPos.SeriennummernEintraege.Add(seriennummerEintrag)
            End If

            Return lagerPos

        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
