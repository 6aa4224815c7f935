/*
 * Decides whether pallet labels scanned at a workstation are booked immediately. A client-wide
 * mode is read from the property store. For the two per-workstation modes, that mode is replaced
 * by the workstation's own setting, read from one of two tables chosen by the production variant.
 */
using System.Data;
using belnetor.RENROZO;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public static class ArbeitsplatzData
    {
        /// <summary>
        /// Column read from whichever workstation table is chosen, so both tables must carry it.
        /// </summary>
        public const string USERPROP_AP_PAL_SCANNEN = "USER_PalettenScannen";
        public const string TABLE_AP_PPS = "ELBELORPpsArbeitsplaetze";
        public const string TABLE_AP_PPS_KEINE = "abaPalettenArbeitsplaetze";

        public static bool ArbeitsplatzFertigscannen(Mandant man, string arbeitsplatz)
        {
            PalEtikettSofortScannenBuchen mod = (PalEtikettSofortScannenBuchen)ConversionHelper.ToInt32(man.PropertyManager.GetValue(250203929));

            if (mod == PalEtikettSofortScannenBuchen.SofortBuchen_AP_ELBELORPpsArbeitsplaetze || mod == PalEtikettSofortScannenBuchen.SofortBuchen_AP_abaPalettenArbeitsplaetze)
            {
                string variante = belnetor.RENROZO.ProduktionFunctions.GetVarianteProduktion(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id);
                var spalte = USERPROP_AP_PAL_SCANNEN;
                // Only the exact variant string compared here selects the PPS table; any other
                // variant, including null, uses the other table.
                var tabelle = variante == "Bauknecht PPS" ? TABLE_AP_PPS : TABLE_AP_PPS_KEINE;

                string sql = $"select {spalte} from {tabelle} with (readuncommitted) ";
                sql += " where Mandant = @Mandant and Arbeitsplatznummer = @Arbeitsplatznummer";

                // If no row matches the client and workstation, QueryFirstOrDefault yields the int
                // default 0 and that value becomes the mode.
                mod = (PalEtikettSofortScannenBuchen)man.MainDevice.QueryFirstOrDefault<int>(
                    sql,
                    new
                    {
                        Mandant = man.Id,
                        Arbeitsplatznummer = arbeitsplatz,
                    });
            }

            // Only these two modes mean immediate booking. A workstation row holding
            // SofortBuchen_AP_abaPalettenArbeitsplaetze also counts, while a row holding the other
            // per-workstation value does not.
            return mod == PalEtikettSofortScannenBuchen.SofortBuchen || mod == PalEtikettSofortScannenBuchen.SofortBuchen_AP_abaPalettenArbeitsplaetze;
        }
    }
}
