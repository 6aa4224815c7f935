' The calls GesamtFM makes on the production order and the feedback. The folder used them but did not define them;
' the user fields of a feedback are those 034 keeps in abaPpsRueckmeldungenUserFields (RueckmeldungUserFieldsData).
Imports System.Runtime.CompilerServices
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports belnetor.Sage100.Integration.Pps

Public Module GesamtFMExtensions

    ''' <summary>The article of the order (its number and variant).</summary>
    <Extension()>
    Public Function ArtikelHelperOL(ByVal fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal man As Mandant) As belnetor.OfficeLine.Integration.ArtikelHelperOL
        Return New belnetor.OfficeLine.Integration.ArtikelHelperOL(man, fa.Artikelnummer, fa.AuspraegungsHandle, New ApplicationStateInfo())
    End Function

    ''' <summary>The user fields of the feedback, kept with it until it is saved.</summary>
    <Extension()>
    Public Function UserProperties(ByVal rm As Rueckmeldung, ByVal man As Mandant) As belnetor.Shared.Data.UserDefinedFieldsCollection
        Return RueckmeldungUserFieldsData.Get(man, rm).UserDefinedFields
    End Function

    <Extension()>
    Public Sub SetRueckmeldungArt(ByVal rm As Rueckmeldung, ByVal man As Mandant, ByVal art As RueckmeldungArt)
        rm.UserProperties(man)(PpsKonstanten.RmUserFields.UserRueckmeldungArt).Value = CShort(art)
    End Sub

End Module
