/*
 * Decides whether a report is an article report whose article has the user-defined field
 * USER_IstPalettenArtikel set to true. Non-article reports, articles that can't be resolved and
 * articles without that field all give false.
 */
#region

using belnetor.Sage100.Integration.Pps;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.Core.Tools;

#endregion

namespace belnetor.Sage100.Wawi.Pps.RENROZO;

public static class RueckmeldungExt
{
    public static bool IstVersandeinheitenArtikel(this Rueckmeldung rueckmeldung, Mandant mandant)
    {
        if (rueckmeldung.RueckmeldungTyp != (int)RueckmeldungTypType.Artikel)
            return false;

        if (rueckmeldung.ArtikelItem(mandant) == null || !rueckmeldung.ArtikelItem(mandant).UserDefinedFields.Contains("USER_IstPalettenArtikel"))
            return false;

        return rueckmeldung.ArtikelItem(mandant).UserDefinedFields["USER_IstPalettenArtikel"].Value.ToBoolean();
    }
}
