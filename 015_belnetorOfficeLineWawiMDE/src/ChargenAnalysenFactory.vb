' Calls two static methods in a batch-analysis component through ObjectFactory, by their type and
' method names. One returns the stock positions for a production document position; the other
' reports whether that position has analysis characteristics. A null result from either call is
' raised as an OfficeLineException. Any exception is passed on to the caller.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.abaEnum
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.Shared

Public Class ChargenAnalysenFactory


    Public Shared Function GetLagerBestand(man As Mandant, faBelId As Integer, faBelPosId As Integer, ignoreSperrLager As Boolean,
                                    filterPpsFaAnalysen As Boolean, analysenInToleranzOnly As Boolean,
                                    Optional minFreigabestatus As abaEnum.abaFREIGABE_STATUS? = Nothing) As MengePositionItemCollection

        Dim mef As Object = Nothing
        ' Assembly and type name joined by a comma, resolved by ObjectFactory at run time.
        Const cClass As String = "belnetor.Sage100.Wawi.RVB.ChargenAnalysen, belnetor.Sage100.Wawi.RVB.ChargenAnalysen.Data.PpsAnalysenMerkmaleData"
        Const cMethod As String = "GetLagerBestand2"

        Try
            ' The argument array keeps seven slots in both branches, so the target method always
            ' gets the same positional signature.
            If minFreigabestatus Is Nothing Then
                mef = ObjectFactory.ExecuteStaticMethod(cClass, cMethod, {man, faBelId, faBelPosId, ignoreSperrLager, filterPpsFaAnalysen, analysenInToleranzOnly, Nothing})
            Else
                ' The release status is passed as its integer code, not as the enum value.
                Dim freigabeStatusCode As Integer? = CInt(minFreigabestatus.Value)
                mef = ObjectFactory.ExecuteStaticMethod(cClass, cMethod, {man, faBelId, faBelPosId, ignoreSperrLager, filterPpsFaAnalysen, analysenInToleranzOnly, freigabeStatusCode})
            End If


            ' A null result counts as a failed call, not as an empty collection.
            If mef Is Nothing Then
                Throw New OfficeLineException(String.Format("Aufruf der Methode '{0}' fehlgeschlagen.", cMethod))
            End If

            ' A result of another type makes this cast throw InvalidCastException.
            Return DirectCast(mef, MengePositionItemCollection)

        Catch ex As Exception
            mef = Nothing
            ' A bare Throw re-raises the same exception with its stack trace unchanged.
            Throw
        End Try
    End Function

    Public Shared Function FaBelegePositionMitAnalysenMerkmalen(man As Mandant, faBelId As Integer, faBelPosId As Integer) As Boolean
        Dim mef As Object = Nothing
        Const cClass As String = "belnetor.Sage100.Wawi.RVB.ChargenAnalysen, belnetor.Sage100.Wawi.RVB.ChargenAnalysen.Data.PpsFaBelegePositionenAnalysenMerkmaleData"
        Const cMethod As String = "FaBelegePositionMitAnalysenMerkmalen"

        Try
            mef = ObjectFactory.ExecuteStaticMethod(cClass, cMethod, {man, faBelId, faBelPosId})

            If mef Is Nothing Then
                Throw New OfficeLineException(String.Format("Aufruf der Methode '{0}' fehlgeschlagen.", cMethod))
            End If

            Return DirectCast(mef, Boolean)

        Catch ex As Exception
            mef = Nothing
            Throw
        End Try
    End Function


End Class
