' Gathers the enums and constant strings shared by the Grobplan code. These cover the display and
' export modes, quantity-change modes, interval durations, quantity kinds, Mandant property ids,
' user-field names and unit abbreviations. A small helper turns a list id into the name of its
' definition list.
Imports Renlarex.OfficeLine.Wawi.Tools

Public Class GrobplanEnum

#Region " abaExcelExportModus "
    ''' <summary>
    ''' Export modes share their member names with abaAnzeigeModus, but the two are distinct types
    ''' and need an explicit cast to convert between them.
    ''' </summary>
    Public Enum abaExcelExportModus
        Grobplan
        Grundproduktion
    End Enum
#End Region

#Region " abaAnzeigeModus "
    Public Enum abaAnzeigeModus
        Grobplan
        Grundproduktion
    End Enum
#End Region

#Region " abaModusMengenAenderung "
    Public Enum abaModusMengenAenderung
        Fertigungsmenge
        AnzahlPaletten
    End Enum
#End Region

#Region " abaGarritixListId "
    ''' <summary>
    ''' Only one list id is defined; GetDefinitionListname turns it into a list name.
    ''' </summary>
    Public Enum abaGarritixListId
        BelnetorPpsGrobplanApArtikelIntervallAddFertigungsauftrag = 1
    End Enum
#End Region

#Region " GrobplanIntervallDauer "
    ''' <summary>
    ''' Kalenderwochen is member 0, so a GrobplanIntervall built with the parameterless constructor
    ''' defaults to the weekly duration.
    ''' </summary>
    Public Enum GrobplanIntervallDauer
        Kalenderwochen
        Arbeitstage
    End Enum
#End Region




#Region " GrobplanMengenart "
    ''' <summary>
    ''' The values are explicit and skip from 3 to 11, so reordering the members does not change any
    ''' member's number.
    ''' </summary>
    Public Enum GrobplanMengenart
        Basis = 0
        Handel = 1
        Verpackung = 2
        Lager = 3
        GewichtKilogramm = 11
        GewichtTonnen = 12
    End Enum
#End Region

#Region " ManProp "
    ''' <summary>
    ''' Each member carries a fixed numeric id, so renaming a member keeps its number, while
    ''' changing a number changes which property is meant.
    ''' </summary>
    Public Enum ManProp
        GrundproduktionArtikelgruppePueree = 250207834
        GrobproduktionsPlanAnzahlWochen = 250207818
        GrobproduktionsPlanAenderungUnterbaugruppen = 250207819
        GrobproduktionsPlanErzeugungUnterbaugruppen = 250207820
        GrobproduktionsPlanFaBegonnenFarbe = 250207821
        GrobproduktionsPlanFaNichtEingelastetFarbe = 250207822
        GrobproduktionsPlanFaNeuFarbe = 250207823
        GrobproduktionsPlanKwMemoFarbe = 250207824
        GrobproduktionsPlanKwSummeFarbe = 250207825
        GrobproduktionsPlanApGrSummeFarbe = 250207826
        GrobproduktionsPlanMengenart = 250207827
        GrobproduktionsPlanMengeneinheitDezimalstellen = 250207828
        GrobproduktionsPlanLosgroessenBeachten = 250207829
        GrobproduktionsPlanFaBeendetFarbe = 250207830
        GrobproduktionsPlanAnzeigeFaBeendet = 250207831
        GrobproduktionsPlanHalbfabrikateAGR = 250207832
        GrobproduktionsPlanHalbfabrikateAP = 250207833
        GrobproduktionsPlanIntervallDauer = 250207835
		GrobproduktionsPlanAnzahlWerktage = 250204101
    End Enum
#End Region

End Class

Public Class GrobplanGarritixHelper
	Public Shared Function GetDefinitionListname(garritixListId As GrobplanEnum.abaGarritixListId) As String
		' The enum member name is the list name, so renaming a member of abaGarritixListId changes
		' which definition list is used.
		Return garritixListId.ToString()
	End Function
End Class

''' <summary>
''' The nested structures serve only as containers for Const strings and have no instance members.
''' </summary>
Public Class GrobplanKonstanten

#Region " Mengeneinheiten "
	Public Structure Mengeneinheiten
		Public Const Kilogramm As String = "kg"
		Public Const Tonnen As String = "t"
		Public Const Basis As String = "BME"
		Public Const Lager As String = "LME"
		Public Const Verkauf As String = "VK"
		Public Const Verpackung As String = "VP"
	End Structure
#End Region

#Region " BenutzerfelderArtikel "
	''' <summary>
	''' Names of user-defined article fields, each with the USER_ prefix.
	''' </summary>
	Public Structure BenutzerfelderArtikel
		Public Const UserVpVkUmrechnung As String = "USER_VPVKUmrechnung"
		Public Const UserGewichtVkNetto As String = "USER_GewichtVkNetto"
		Public Const UserGewichtVkBrutto As String = "USER_GewichtVkBrutto"
	End Structure
#End Region

#Region " BenutzerfelderArbeitsplatz "
	''' <summary>
	''' Names of user-defined workplace fields, each with the USER_ prefix.
	''' </summary>
	Public Structure BenutzerfelderArbeitsplatz
		Public Const UserKapazitaet As String = "USER_Kapazitaet"
		Public Const UserVerpackungslinie As String = "USER_Verpackungslinie"
		Public Const UserIstAnzeigeGrobplanZulaessig As String = "USER_IstAnzeigeGrobplanZulaessig"
		Public Const UserArbeitsgangnummer As String = "USER_Arbeitsgangnummer"
	End Structure
#End Region

End Class
