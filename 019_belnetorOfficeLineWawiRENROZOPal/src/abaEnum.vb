' The enumerations 019 reaches as abaEnum (defined by no folder): those of 131's RENROZO.Basic.abaEnum and 011's
' Integration.abaEnum are inherited (this class in the folder's namespace also settles which abaEnum its files mean);
' the inventory method is KHKIVBelege.USER_MDEInventurmethode, feedback types are ELBELORPpsRueckmeldungen.Typ.
Public Class abaEnum
    Inherits belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum

    ''' <summary>Pallet inventory method of a count list (USER_MDEInventurmethode).</summary>
    Public Enum abaInventurMethodEnum
        Standard = 0
        Rolling = 1
        TableBased = 2
        TableBasedMitPalDetalils = 3
    End Enum

    ''' <summary>Kind of a production feedback (values of ELBELORPpsRueckmeldungen.Typ).</summary>
    Public Enum abaRUECKMELDUNG_TYP As Short
        VOLLSTARTMELDUNG = 1
        MATERIALAUSGABE = 2
        FERTIGUNGSMELDUNG = 6
    End Enum

    ''' <summary>Stock effect of a behaviour configuration (values as 129's PalettenEnum.PalLagerWirkung).</summary>
    Public Enum abaCHECK_STATE
        DoNothing = 0
    End Enum

    ''' <summary>Quantity kinds of an article (values as Renlarex.OfficeLine.Engine.ArtikelMengenart).</summary>
    Public Enum abaArtikelMengenart As Short
        MengenartBasis = 0
        MengenartLager = 1
        MengenartHandel = 2
        MengenartVerpackung = 3
    End Enum

End Class
