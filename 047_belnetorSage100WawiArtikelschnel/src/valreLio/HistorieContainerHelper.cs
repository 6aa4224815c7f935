/*
 * Moves data between history rows and the form container in both directions. The first Merge
 * appends every row as a container item with display fields and a conversion factor; the second
 * copies only the two entered quantities from container items back onto the rows with the same ID,
 * so other row fields are never changed from the form.
 */
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using belnetor.Artikelschnellerfassung.Entities;

namespace belnetor.Artikelschnellerfassung.valreLio
{
    /// <summary>Carries history rows into the form's container and the quantities entered in the form back onto the rows (by ID).</summary>
    public static class HistorieContainerHelper
    {
        public static HistorieContainerItem Merge(Mandant mandant, List<HistoriePositionen> positionen, HistorieContainerItem bo)
        {
            // Items are appended, so existing container items stay; UmrechnungsFaktorVK is
            // MengeBasis / Menge, e.g. 24 / 2 = 12, and 1 when Menge is zero.
            foreach (var hp in positionen)
                bo.HistoriePositionenContainer.Add(new HistoriePosContainerItem
                {
                    Mandant = mandant.Id, ConnID = hp.ConnID, ID = hp.ID, BelID = hp.BelID, BelPosID = hp.BelPosID,
                    A0Empfaenger = hp.A0Empfaenger, A0Matchcode = hp.A0Matchcode, Belegkennzeichen = hp.Belegkennzeichen,
                    Belegart = hp.Belegart, Belegjahr = hp.Belegjahr, Belegdatum = hp.Belegdatum, Belegnummer = hp.Belegnummer,
                    Artikelnummer = hp.Artikelnummer, ArtikelMatchcode = hp.ArtikelMatchcode, AuspraegungID = hp.AuspraegungID,
                    Langtext = hp.Bezeichnung1, Einzelpreis = hp.Einzelpreis, Erfassungsart = hp.Erfassungsart, Menge = hp.Menge,
                    MengeBasis = hp.MengeBasis, Mengeneinheit = hp.Mengeneinheit, MengeBasiseinheit = hp.MengeBasiseinheit,
                    UmrechnungsFaktorVK = hp.Menge != 0 ? hp.MengeBasis / hp.Menge : 1m,
                    MengeEingabe = hp.MengeEingabe, MengeVPEingabe = hp.MengeVPEingabe
                });
            // The same container object passed in is returned.
            return bo;
        }

        public static void Merge(HistorieContainerItem bo, List<HistoriePositionen> positionen)
        {
            foreach (var item in bo.HistoriePositionenContainer)
            {
                // Matching is by ID only, which is unique within one session, so the rows should
                // all belong to the container's session.
                var hp = positionen.FirstOrDefault(p => p.ID == item.ID);
                // Container items without a matching row are skipped.
                if (hp == null)
                    continue;
                hp.MengeEingabe = item.MengeEingabe;
                hp.MengeVPEingabe = item.MengeVPEingabe;
            }
        }
    }
}
