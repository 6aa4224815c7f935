/*
 * Provides static service calls that act on a Beleg. PreprareKontoArtikelInfo clears the
 * document's account-article ID text and then copies in the text of the first temp entry stored
 * for the document's entry ID. SetArtikelLieferantMengeneinheit finds the first selected position
 * and applies the supplier purchase unit stored in its properties through
 * ArtikelLieferantMengeneinheitHelper. Both methods log errors to TraceLog and rethrow them.
 */
using System;
using System.Linq;
using System.Security;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Tools;
using Renlarex.Core.Data;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.ServiceCalls
{
    public static class BelegServiceCalls
    {
        #region TmpBeleg Kontoartikelliste
        public static void PreprareKontoArtikelInfo(Mandant mandant, Beleg beleg)
        {
            try
            {
                // Clearing first means that when no temp entries exist, the document keeps an
                // empty text rather than an earlier value.
                BasicFunctions.SetBelegKontoArtikelIdText(beleg, string.Empty);
                var belegErfassungsId = BasicFunctions.GetBelegErfassungsId(mandant, beleg);
                var kontoArtikelIdListe = TmpBelegeKontoArtikelData.GetList(mandant, belegErfassungsId, null);
                if (kontoArtikelIdListe == null) return;
                // Only the first entry's text is used here, while PositionKontoArtikelInfo joins
                // the texts of all entries.
                var kontoArtikelPasst = kontoArtikelIdListe.FirstOrDefault();
                if (kontoArtikelPasst == null) return;
                var kontoArtikelIdText = kontoArtikelPasst.KontoArtikelIdText;
                BasicFunctions.SetBelegKontoArtikelIdText(beleg, kontoArtikelIdText);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        #endregion TmpBeleg Kontoartikelliste

        #region LieferantMengeneinheiten
        public static void SetArtikelLieferantMengeneinheit(Mandant mandant, Beleg beleg, NamedParameters parameters)
        {
            try
            {
                // A position counts as selected only if its Bag has IsSelected and that value
                // converts to true. The first such position is used.
                var position = beleg.Positionen.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") && p.Bag.ShortValues["IsSelected"].ToBoolean());
                if (position == null) return;

                // A missing property gives "", and a blank value ends the call without any change.
                var artikelLieferantMengenheit = position.GARRITIXProperties.ExistParameter("BelnetorArtikelLieferantMengeneinheit") ?
                    position.GARRITIXProperties.StringValues["BelnetorArtikelLieferantMengeneinheit"] : "";
                if (string.IsNullOrWhiteSpace(artikelLieferantMengenheit)) return;

                ArtikelLieferantMengeneinheitHelper.SetArtikelLieferantMengeneinheit(mandant, position, artikelLieferantMengenheit);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        #endregion LieferantMengeneinheiten
    }
}
