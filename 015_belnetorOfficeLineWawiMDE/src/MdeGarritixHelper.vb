''' <summary>
''' The customizing (GARRITIX) lists the MDE release fires (Mandant.ExecuteGARRITIX), also named by 016, 017 and 121: the
''' member name is the list name.
''' </summary>
Public Class MdeGarritixHelper

    ''' <summary>
    ''' Only the first member is given a value; each later member up to GarritixLiefConvPPS counts
    ''' up by one, from 100 to 125, so inserting or reordering a member here shifts every following
    ''' number.
    ''' </summary>
    Public Enum MdeGarritixListId
        belnetorMdeBelegBeforeSave = 100
        belnetorMdeBelegAfterSave
        belnetorMdeBelegFreigabeAbfCheckBelegFreigabe
        belnetorMdeBelegFreigabeAbfBeforeKreditlimit
        belnetorMdeBelegFreigabeAbfBeforeLiefersperre
        belnetorMdeBelegFreigabeAbfBeforeSave
        belnetorMdeBelegFreigabeAbfAfterSave
        belnetorMdeBelegFreigabePpsBeforeSave
        belnetorMdeBelegFreigabePpsAfterSave
        belnetorMdeBelegFreigabeKommLagerFuellenAddMdePosition
        belnetorMdeBelegFreigabeKommLagerFuellenBeforeSave
        belnetorMdeBelegFreigabeKommLagerFuellenAfterSave
        belnetorMdeBelegFreigabeKommLagerUmlagerungBeforeSave
        belnetorMdeBelegFreigabeKommLagerUmlagerungAfterSave
        belnetorMdeBuildAbfAfterInitBeleg
        belnetorMdeBuildAbfAfterAddPosition
        belnetorMdeBuildEngineBeforeExecute
        belnetorMdeBuildEngineExecuting
        belnetorMdeBuildEngineAfterExecute
        belnetorMdeBuildKomSave
        belnetorMdeRueckmeldungBeforeSavePpsRueckmeldung
        belnetorMdeRueckmeldungAfterSavePpsRueckmeldung
        BuildAbfBelege
        BuildAbfPos
        GarritixLiefConvABF
        GarritixLiefConvPPS
        ''' <summary>Lists of the online picking into pallets (016 PalInPalOnlineKomm).</summary>
        ListId_20 = 20
        ''' <summary>
        ''' ListId_20 to ListId_22 are numbered explicitly and lie below 100, so they never collide
        ''' with the counted range above.
        ''' </summary>
        ListId_21 = 21
        ListId_22 = 22
    End Enum

    ''' <summary>
    ''' The list name is the enum member's name, so renaming a member changes the list that is
    ''' looked up; a value with no defined member comes back as its number in text.
    ''' </summary>
    Public Shared Function GetDefinitionListname(ByVal garritixListId As MdeGarritixListId) As String
        Return garritixListId.ToString()
    End Function

End Class
