// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Engine.ArtikelVariantenTextType: which text of a variant is asked for.
namespace Renlarex.OfficeLine.Engine
{
    public enum ArtikelVariantenTextType
    {
        Kurztext = 0,
        Langtext = 1,
        // the RENROZO batches (086) ask for the text in the user's language
        LanguageDependent = 2,
        // the variant text with the article's matchcode (097)
        wartMitMatchcode = 3,
        // name of 021 (the matchcode of a feedback article): the variant's short description
        Description = Kurztext,
        // names of 077: the default text (as the one-argument form asks for); short and long text
        Default = Kurztext,
        Beide = 4
    }
}
