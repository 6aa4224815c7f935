''' <summary>
''' Defines numeric ids for list definitions, in groups starting at 1, 52001 and 53001, with alias
''' members that reuse those values. GetDefinitionListname turns an id into the definition name
''' string; for most ids that string is the member's own name, and an id with no case yields an
''' empty string.
''' </summary>
Public Class UiGarritixHelper

    Public Enum UiGarritixListId
        belnetorUiAdressenLookupAdresse = 1
        belnetorUiAdressenLookupKontokorrent
        belnetorUiAdressenLookupBankverbindung
        belnetorUiAdressenLookupKontokorrentAdresse
        belnetorUiAdressenAdresseSaved
        belnetorUiAdressenKundeSaved
        belnetorUiAdressenLieferantSaved
        belnetorUiAdressenBankverbindungSaved
        belnetorUiAbsatzLookupAbsatzplan
        ''' <summary>
        ''' Resets numbering: this member is 52001, and the next two become 52002 and 52003.
        ''' </summary>
        belnetorUiBelegeImportValue = 52001
        belnetorUiBelegeBeforeImportBelegProperties
        belnetorUiBelegeAfterImportBelegProperties
        belnetorUiPalettenenLookupLagerplatz = 53001
        ' the names 124 gives the address lists
        Adressen_Lookup = belnetorUiAdressenLookupAdresse
        ''' <summary>
        ''' Aliases share a value with an earlier member, so code comparing ids cannot tell an alias
        ''' from the member it points to.
        ''' </summary>
        Kontokorrent_Lookup = belnetorUiAdressenLookupKontokorrent
        Bankverbindungen_Lookup = belnetorUiAdressenLookupBankverbindung
        Kontokorrent_Adresse_Lookup = belnetorUiAdressenLookupKontokorrentAdresse
        Adressen_Angelegt = belnetorUiAdressenAdresseSaved
        Kunden_Angelegt = belnetorUiAdressenKundeSaved
        Lieferanten_Angelegt = belnetorUiAdressenLieferantSaved
        Bankverbindungen_Angelegt = belnetorUiAdressenBankverbindungSaved
        ' the name 125 gives its storage-place lookup
        UiPalettenGarritixListUsualImport = belnetorUiPalettenenLookupLagerplatz
        ' the names 121 gives its value lookup and the lists before/after copying the document properties
        KundenBenutzerdefinierteHauptfelder = belnetorUiBelegeImportValue
        BelegImport1 = belnetorUiBelegeBeforeImportBelegProperties
        BelegImport2 = belnetorUiBelegeAfterImportBelegProperties
    End Enum

    ''' <summary>
    ''' Because aliases share values, passing an alias such as Adressen_Lookup returns the same
    ''' string as passing belnetorUiAdressenLookupAdresse.
    ''' </summary>
    Public Shared Function GetDefinitionListname(ByVal garritixListId As UiGarritixListId) As String

        Select Case garritixListId
            Case UiGarritixListId.belnetorUiAdressenLookupAdresse
                Return "belnetorUiAdressenLookupAdresse"

            Case UiGarritixListId.belnetorUiAdressenLookupBankverbindung
                Return "belnetorUiAdressenLookupBankverbindung"

            Case UiGarritixListId.belnetorUiAdressenLookupKontokorrentAdresse
                Return "belnetorUiAdressenLookupKontokorrentAdresse"

            Case UiGarritixListId.belnetorUiAdressenAdresseSaved
                Return "belnetorUiAdressenAdresseSaved"

            Case UiGarritixListId.belnetorUiAdressenKundeSaved
                Return "belnetorUiAdressenKundeSaved"

            Case UiGarritixListId.belnetorUiAdressenLieferantSaved
                Return "belnetorUiAdressenLieferantSaved"

            Case UiGarritixListId.belnetorUiAdressenBankverbindungSaved
                Return "belnetorUiAdressenBankverbindungSaved"

            Case UiGarritixListId.belnetorUiAbsatzLookupAbsatzplan
                Return "belnetorUiAbsatzLookupAbsatzplan"

            Case UiGarritixListId.belnetorUiBelegeImportValue
                Return "belnetorUiBelegeImportValue"

            Case UiGarritixListId.belnetorUiBelegeBeforeImportBelegProperties
                Return "belnetorUiBelegeBeforeImportBelegProperties"

            Case UiGarritixListId.belnetorUiBelegeAfterImportBelegProperties
                Return "belnetorUiBelegeAfterImportBelegProperties"

            Case UiGarritixListId.belnetorUiPalettenenLookupLagerplatz
                ' Enum.ToString does not specify which name it returns when several members share
                ' a value, so this may return the alias UiPalettenGarritixListUsualImport.
                Return garritixListId.ToString

            ' This case has no body, so the Kontokorrent lookup id falls through to the empty
            ' string, as do values outside the enum.
            Case UiGarritixListId.belnetorUiAdressenLookupKontokorrent

        End Select

        Return String.Empty

    End Function

End Class
