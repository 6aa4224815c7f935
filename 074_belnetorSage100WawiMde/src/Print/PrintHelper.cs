/*
 * Resolves the printer and label report for a print area. The workstation setting is used first,
 * and the MDE user's setting when the workstation's is empty or whitespace. Either object may be
 * null. A print area the switch does not handle returns null.
 */
using belnetor.Mde;

namespace belnetor.Sage100.Wawi.Mde.Print
{
    public static class PrintHelper
    {
        public static string GetDrucker(MdeUser mdeUser, MdeArbeitsplatz arbeitsplatz, Druckbereich druckbereich)
        {
            // Stays null for any print area not listed in the switch.
            string printer = null;
            switch (druckbereich)
            {
                case Druckbereich.Einkauf:
                    printer = arbeitsplatz?.DruckerEK;
                    // A whitespace-only workstation value counts as unset. The user's value is
                    // then returned as it is, so the result can still be null or blank.
                    if (string.IsNullOrWhiteSpace(printer))
                        printer = mdeUser?.DruckerEK;
                    break;
                case Druckbereich.Verkauf:
                    printer = arbeitsplatz?.DruckerVK;
                    if (string.IsNullOrWhiteSpace(printer))
                        printer = mdeUser?.DruckerVK;
                    break;
                case Druckbereich.Lager:
                    printer = arbeitsplatz?.DruckerLager;
                    if (string.IsNullOrWhiteSpace(printer))
                        printer = mdeUser?.DruckerLager;
                    break;
                case Druckbereich.Pps:
                    printer = arbeitsplatz?.DruckerPps;
                    if (string.IsNullOrWhiteSpace(printer))
                        printer = mdeUser?.DruckerPps;
                    break;
                case Druckbereich.Vaterpalette:
                    printer = arbeitsplatz?.DruckerVaterpalette;
                    if (string.IsNullOrWhiteSpace(printer))
                        printer = mdeUser?.DruckerVaterpalette;
                    break;
                case Druckbereich.KomPalette:
                    printer = arbeitsplatz?.DruckerKom;
                    if (string.IsNullOrWhiteSpace(printer))
                        printer = mdeUser?.DruckerKom;
                    break;
                case Druckbereich.Mischpalette:
                    printer = arbeitsplatz?.DruckerMischpalette;
                    if (string.IsNullOrWhiteSpace(printer))
                        printer = mdeUser?.DruckerMischpalette;
                    break;
            }
            return printer;
        }

        public static string GetEtikett(MdeUser mdeUser, MdeArbeitsplatz arbeitsplatz, Druckbereich druckbereich)
        {
            // Only the three pallet areas have labels; Einkauf, Verkauf, Lager and Pps return
            // null.
            string report = null;
            switch (druckbereich)
            {
                case Druckbereich.Vaterpalette:
                    report = arbeitsplatz?.EtikettVaterpalette;
                    if (string.IsNullOrWhiteSpace(report))
                        report = mdeUser?.EtikettVaterpalette;
                    break;
                case Druckbereich.KomPalette:
                    report = arbeitsplatz?.EtikettKom;
                    if (string.IsNullOrWhiteSpace(report))
                        report = mdeUser?.EtikettKom;
                    break;
                case Druckbereich.Mischpalette:
                    report = arbeitsplatz?.EtikettMischpalette;
                    if (string.IsNullOrWhiteSpace(report))
                        report = mdeUser?.EtikettMischpalette;
                    break;
            }
            return report;
        }
    }
}
