' The texts and names of the PPS traceability (Resources.resx): messages, stock movement kinds, user fields and the
' GARRITIX property names under which objects travel with an order or a feedback.
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("belnetor.OfficeLine.Wawi.RENROZO.PPS.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ErrFaLiegtVorHeutigemDatum() As String
            Get
                Return ResourceManager.GetString("ErrFaLiegtVorHeutigemDatum", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrParentFaLiegtVorUnterFa() As String
            Get
                Return ResourceManager.GetString("ErrParentFaLiegtVorUnterFa", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrUnterauftraegeNichtBeendet() As String
            Get
                Return ResourceManager.GetString("ErrUnterauftraegeNichtBeendet", Culture)
            End Get
        End Property

        Friend ReadOnly Property errFertigungsauftrag_X0_IstGesperrt() As String
            Get
                Return ResourceManager.GetString("errFertigungsauftrag_X0_IstGesperrt", Culture)
            End Get
        End Property

        Friend ReadOnly Property GarritixPropertyAbaArtikelRueckmeldung() As String
            Get
                Return ResourceManager.GetString("GarritixPropertyAbaArtikelRueckmeldung", Culture)
            End Get
        End Property

        Friend ReadOnly Property InfoPPSReservierungLoeschen() As String
            Get
                Return ResourceManager.GetString("InfoPPSReservierungLoeschen", Culture)
            End Get
        End Property

        Friend ReadOnly Property LagerAktualisierenLagerjobMemo() As String
            Get
                Return ResourceManager.GetString("LagerAktualisierenLagerjobMemo", Culture)
            End Get
        End Property

        Friend ReadOnly Property LagerAktualisierenLagerjobStandardtext() As String
            Get
                Return ResourceManager.GetString("LagerAktualisierenLagerjobStandardtext", Culture)
            End Get
        End Property

        Friend ReadOnly Property LagerAktualisierenRmMemo() As String
            Get
                Return ResourceManager.GetString("LagerAktualisierenRmMemo", Culture)
            End Get
        End Property

        Friend ReadOnly Property LagerAktualisierenRmMemoManuell() As String
            Get
                Return ResourceManager.GetString("LagerAktualisierenRmMemoManuell", Culture)
            End Get
        End Property

        Friend ReadOnly Property LagerbewegungsartEntnahme() As String
            Get
                Return ResourceManager.GetString("LagerbewegungsartEntnahme", Culture)
            End Get
        End Property

        Friend ReadOnly Property LagerbewegungsartZugang() As String
            Get
                Return ResourceManager.GetString("LagerbewegungsartZugang", Culture)
            End Get
        End Property

        Friend ReadOnly Property UserFieldFaBelegSollEndInklPuffer() As String
            Get
                Return ResourceManager.GetString("UserFieldFaBelegSollEndInklPuffer", Culture)
            End Get
        End Property

        Friend ReadOnly Property UserFieldFaBelegSollStartInklPuffer() As String
            Get
                Return ResourceManager.GetString("UserFieldFaBelegSollStartInklPuffer", Culture)
            End Get
        End Property

        Friend ReadOnly Property belnetorTermMitBegonneneAuftraege() As String
            Get
                Return ResourceManager.GetString("belnetorTermMitBegonneneAuftraege", Culture)
            End Get
        End Property

        Friend ReadOnly Property belnetorTermMitOberauftraege() As String
            Get
                Return ResourceManager.GetString("belnetorTermMitOberauftraege", Culture)
            End Get
        End Property

        Friend ReadOnly Property belnetorTermMitParallelauftraege() As String
            Get
                Return ResourceManager.GetString("belnetorTermMitParallelauftraege", Culture)
            End Get
        End Property

        Friend ReadOnly Property belnetorTermMitUnterauftraege() As String
            Get
                Return ResourceManager.GetString("belnetorTermMitUnterauftraege", Culture)
            End Get
        End Property

        Friend ReadOnly Property belnetorTerminierungsConfig() As String
            Get
                Return ResourceManager.GetString("belnetorTerminierungsConfig", Culture)
            End Get
        End Property

        Friend ReadOnly Property belnetorTermRecalcFA() As String
            Get
                Return ResourceManager.GetString("belnetorTermRecalcFA", Culture)
            End Get
        End Property

    End Module

End Namespace
