namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    // The user fields of the availability check by entity; a member's name is the field's name (Constants.UserFields).
    public enum UserDefinedArtikelFields { USER_Nachlieferung, USER_AnnahmeschlussWochentag }
    public enum UserDefinedKontokorrentFields { USER_Teilmengenlieferung }
    public enum UserDefinedBelegartFields { USER_VerfuegbarkeitHinweistext, USER_PruefeAuslieferungAb }
    public enum UserDefinedBelegFields { USER_OCDate }
    public enum UserDefinedBelegpositionFields { USER_OCDate }

    /// <summary>Setting 250204121 (weekday of the order deadline): 0 none, 1..7 Monday..Sunday, ArtikelBestWt the article's weekday.</summary>
    public enum AnnahmeschlussWochentag : short { ArtikelBestWt = 8 }
}
