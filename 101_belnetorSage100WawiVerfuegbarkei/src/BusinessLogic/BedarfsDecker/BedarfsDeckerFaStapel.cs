/*
 * Covers the demand of a document line through a production dispatch batch. Prepare finds or
 * creates the batch for the document date, a batch line and a causer record, and adds the line's
 * base demand to the batch line's quantity. It stores these three objects and two reference items
 * on the line, but saves nothing. Execute reads the objects back from the line, fills missing
 * causer IDs and saves each one, as an insert when no stored record is found and otherwise as an
 * update. Both methods log and rethrow any exception.
 */
#region using

using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Renlarex.OfficeLine.Wawi.BelegEngine;

using System;
using System.Linq;

#endregion

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic.BedarfsDecker
{
    public class BedarfsDeckerFaStapel : IBedarfsDecker
    {
        public const short StapelTyp = 2;                                   // 1: Einkauf, 2: Artikelproduktion, 3: Artikelbestellung, 4: Einkaufsbestellung

        public Enums.BedarfsdeckerModus BedarfsdeckerModus => Enums.BedarfsdeckerModus.DispoStapelProduktion;

        public void Prepare(
            Renlarex.OfficeLine.Engine.Mandant man,
            BelegPosition belPos
        )
        {
            try
            {
                // suchen, ob Bedarfsmenge einer FA-Sonderbestellung existiert
                Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelItem                   sbFaDispoStapelItem    = null;
                Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem         sbFaPosItem            = null;
                Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherItem sbFaPosVerursacherItem = null;

                Entities.BedarfsDeckerRefItem sbFaRefItem = null;
                // Only a line with a positive Handle looks for a previous reference; otherwise
                // sbFaRefItem stays null and all three objects are created fresh.
                if (belPos.Handle > 0)
                {
                    // Referenz-ID (SonderbestellungFaStapel)
                    sbFaRefItem = belPos.GetBedarfsDeckerRefItem(true) ?? BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, belPos, true);

                    if (sbFaRefItem != null && sbFaRefItem.Mode == Enums.BedarfsdeckerModus.DispoStapelProduktion)
                    {
                        // Reuse the existing batch, line and causer only when the stored reference
                        // was made in DispoStapelProduktion mode; otherwise fresh ones are created
                        // below.
                        sbFaDispoStapelItem = GetDispoStapelItem(man, belPos);
                        // The batch is found again from the document date, and the batch line and
                        // causer from IDs kept in the old reference. Whichever of them is not
                        // found stays null and is created below.
                        sbFaPosItem = GetDispoStapelPositionItem(man, sbFaRefItem.DispoStapelPosId);
                        sbFaPosVerursacherItem = GetDispostapelBedarfVerursacherItem(man, sbFaRefItem.BelPosId);
                    }
                }

                // Aktuelle Bedarfssituation der Position prüfen
                var refItem = BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, belPos, false) ?? new Entities.BedarfsDeckerRefItem { MengeBasis = 0, Uuid = belPos.BelPosUuid() };
                // The reference starts in Bestellung mode and is switched to DispoStapelProduktion
                // only once the quantities are set; it is put on the line only at the end.
                refItem.SetMode(man, Enums.BedarfsdeckerModus.Bestellung);

                // ---
                if (sbFaDispoStapelItem == null)            sbFaDispoStapelItem = CreateDispoStapel(man, belPos);
                // A new batch line draws a fresh number through GetTan and is marked New, which
                // later skips subtracting the old reference quantity.
                if (sbFaPosItem == null)                    sbFaPosItem = CreateDispoStapelPosition(man, sbFaDispoStapelItem.Stapelkennung, belPos, true);
                // The new causer is tied to the batch line's ID and the line's HandleNew, so the
                // batch line must exist first.
                if (sbFaPosVerursacherItem == null)         sbFaPosVerursacherItem = CreateDispoStapelPositionVerursacher(man, sbFaPosItem, belPos.HandleNew);

                // Parameter im Beleg setzen, die noch in den sbFaPosItem einfließen dürfen
                SetBelegPositionBedarfsdeckerDispoStapel(belPos, sbFaDispoStapelItem);
                // Prepare keeps these objects in the line's GARRITIX properties; Execute reads them
                // back from there, so Prepare must run first on the same line.
                SetBelegPositionBedarfsdeckerDispoStapelPos(belPos, sbFaPosItem);
                SetBelegPositionBedarfsdeckerDispoStapelPosVerursacher(belPos, sbFaPosVerursacherItem);

                // Aktuelle Bedarfsmenge der Position setzen
                sbFaPosItem.Fertigungsmenge   = (sbFaPosItem.Fertigungsmenge ?? 0) + belPos.BedarfsdeckerMengeBasis();

                // aktuell geprüfte Positionsbedarfsmenge entfernen; a freshly created batch line holds none of it
                if (sbFaRefItem != null && sbFaPosItem.State != Renlarex.OfficeLine.Data.Entities.EntityDataState.New)
                    sbFaPosItem.Fertigungsmenge = sbFaPosItem.Fertigungsmenge - sbFaRefItem.MengeBasis;
                // Bedarfsmenge is the net quantity, as Fertigungsmenge.
                sbFaPosItem.Bedarfsmenge      = sbFaPosItem.Fertigungsmenge;

                // Bedarfserkennung für Position setzen
                sbFaPosVerursacherItem.MengeBasis = belPos.BedarfsdeckerMengeBasis();

                // BedarfsdeckerRef für Position setzen
                refItem.MengeBasis = sbFaPosItem.Fertigungsmenge.Value;
                // Worked example: an existing batch line not in New state holds 10, including an
                // earlier 4 from this line (old reference MengeBasis 4), and the line now needs 6.
                // Fertigungsmenge and Bedarfsmenge become 10 + 6 − 4 = 12, and refItem.MengeBasis
                // takes that batch total, not the line's 6. If the old reference had another mode,
                // the batch line is new, nothing is subtracted and the result is 6. The delivery
                // date is the batch line's end date plus Karenz days.
                refItem.Liefertermin = sbFaPosItem.EndterminValue.AddKarenzDays(man, sbFaPosItem.ArtikelnummerValue, false);
                refItem.SetMode(man, Enums.BedarfsdeckerModus.DispoStapelProduktion);
                belPos.SetBedarfsDeckerRefItem(refItem, false);
                // The true slot keeps the earlier reference, which may be null, while the false
                // slot gets the new one; a later Prepare on the same line reads the true slot
                // first.
                belPos.SetBedarfsDeckerRefItem(sbFaRefItem, true);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);

                throw;
            }
        }

        public void Execute(
            Renlarex.OfficeLine.Engine.Mandant man,
            BelegPosition belPos
        )
        {
            try
            {
                // Parameter im Beleg holen
                var dispoStapel = GetBelegPositionBedarfsdeckerDispoStapel(belPos);
                // These come from the line's GARRITIXProperties written by Prepare; without a
                // prior Prepare they are null and their first use below throws.
                var dispoStapelPos = GetBelegPositionBedarfsdeckerDispoStapelPos(belPos);
                var bedarfsDeckerSbFaPosVerursacher = GetBelegPositionBedarfsdeckerDispoStapelPosVerursacher(belPos);

                // Bedarfserkennung ergänzen
                if (bedarfsDeckerSbFaPosVerursacher.VerursacherID == 0) bedarfsDeckerSbFaPosVerursacher.VerursacherID = belPos.Handle;
                // IDs already set are kept; only zero values are filled from the line's Handle and
                // VorgangspositionsHandle.
                if (bedarfsDeckerSbFaPosVerursacher.ReferenzID   == 0) bedarfsDeckerSbFaPosVerursacher.ReferenzID   = belPos.VorgangspositionsHandle;

                // Objekte speichern
                if (GetDispoStapelItem(man, belPos) == null) dispoStapel.Save();
                // Each check queries the store again. The batch is saved only when none exists for
                // the document date and is otherwise left as is, while an existing batch line or
                // causer is marked Modified so that the save updates it instead of inserting it.
                if (GetDispoStapelPositionItem(man, dispoStapelPos.ID) == null) dispoStapelPos.Save();
                else { dispoStapelPos.State = Renlarex.OfficeLine.Data.Entities.EntityDataState.Modified; dispoStapelPos.Save(); }
                // The causer lookup uses the VerursacherID filled above. An ID of 0 is never
                // looked up, so in that case the causer is saved in its current state.
                if (GetDispostapelBedarfVerursacherItem(man, bedarfsDeckerSbFaPosVerursacher.VerursacherID) == null) bedarfsDeckerSbFaPosVerursacher.Save();
                else { bedarfsDeckerSbFaPosVerursacher.State = Renlarex.OfficeLine.Data.Entities.EntityDataState.Modified; bedarfsDeckerSbFaPosVerursacher.Save(); }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);

                throw;
            }
        }

        /// <summary>
        /// Returns the batch line that Prepare stored on this line, or null before Prepare has run.
        /// </summary>
        public object GetBedarfsdeckerInstance(
            BelegPosition belPos
        )
        => GetBelegPositionBedarfsdeckerDispoStapelPos(belPos);

        #region private

        /// <summary>
        /// Reads the batch from the line's properties; the result is null when the key is absent,
        /// and a value of another type fails the cast.
        /// </summary>
        private static Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelItem GetBelegPositionBedarfsdeckerDispoStapel(
            BelegPosition belPos
        )
        {
            Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelItem dispoStapel = null;
            if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerFaDispoStapel")) dispoStapel = (Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelItem)belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerFaDispoStapel"];
            if (dispoStapel != null) return dispoStapel;
            return null;
        }

        /// <summary>
        /// Same as above, for the batch line under its own key.
        /// </summary>
        private static Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem GetBelegPositionBedarfsdeckerDispoStapelPos(
            BelegPosition belPos
        )
        {
            Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem dispoStapelPos = null;
            if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerFaDispoStapelPos")) dispoStapelPos = (Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem)belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerFaDispoStapelPos"];
            if (dispoStapelPos != null) return dispoStapelPos;
            return null;
        }

        /// <summary>
        /// Same pattern for the causer; the key must match the one used by its setter.
        /// </summary>
        private static Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherItem GetBelegPositionBedarfsdeckerDispoStapelPosVerursacher(
            BelegPosition belPos
        )
        {
            Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherItem dispoStapelPosVerursacher = null;
            if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerDispoStapelPosVerursacher")) dispoStapelPosVerursacher = (Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherItem)belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerDispoStapelPosVerursacher"];
            if (dispoStapelPosVerursacher != null) return dispoStapelPosVerursacher;
            return null;
        }

        /// <summary>
        /// Overwrites any object already stored under this key, so the latest Prepare wins.
        /// </summary>
        private static void SetBelegPositionBedarfsdeckerDispoStapel(
            BelegPosition belPos,
            Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelItem item
        )
        => belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerFaDispoStapel"] = item;

        private static void SetBelegPositionBedarfsdeckerDispoStapelPos(
            BelegPosition belPos,
            Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem item
        )
        => belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerFaDispoStapelPos"] = item;

        private static void SetBelegPositionBedarfsdeckerDispoStapelPosVerursacher(
            BelegPosition belPos,
            Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherItem item
        )
        => belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerDispoStapelPosVerursacher"] = item;

        /// <summary>
        /// Looks the batch up by the identifier derived from the parent document's date, so lines
        /// of documents whose dates give the same identifier share one batch.
        /// </summary>
        private static Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelItem GetDispoStapelItem(
            Renlarex.OfficeLine.Engine.Mandant man,
            BelegPosition belPos
        )
        {
            var stapel = man.MainDevice.Entities.PpsDispostapel.GetItem(BedarfsDeckerDispoStapel.GetStappelKennung(belPos.Parent.Belegdatum), man.Id);
            return stapel;
        }

        /// <summary>
        /// Looks up a batch line by its ID for this client; returns null when none is stored.
        /// </summary>
        private static Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem GetDispoStapelPositionItem(
            Renlarex.OfficeLine.Engine.Mandant man,
            int posId
        )
        {
            var pos = man.MainDevice.Entities.PpsDispostapelPositionen.GetItem(posId, man.Id);
            if (pos == null) return null;
            return pos;
        }

        private static Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem GetDispoStapelPositionItem(
            Renlarex.OfficeLine.Engine.Mandant man,
            Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelItem stapel,
            BelegPosition belPos
        )
        {
            var whereClause = new Renlarex.OfficeLine.Data.QueryParameterList();
            whereClause.AddClauseParameter("Mandant",           man.Id);
            whereClause.AddClauseParameter("Stapelkennung",     stapel.Stapelkennung);
            whereClause.AddClauseParameter("Artikelnummer",     belPos.Artikelnummer);
            whereClause.AddClauseParameter("AuspraegungID",     belPos.AuspraegungsHandle);

            var pos = man.MainDevice.Entities.PpsDispostapelPositionen.GetItem(whereClause);

            if (pos == null) return null;

            pos.State = Renlarex.OfficeLine.Data.Entities.EntityDataState.Unchanged;
            return pos;
        }

        private static Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherItem GetDispostapelBedarfVerursacherItem(
            Renlarex.OfficeLine.Engine.Mandant man,
            int                              belPosId
        )
        {
            // An ID of 0 means no causer and is answered without a query.
            if (belPosId == 0) return null;

            // Only causers of the Fertigungsauftrag kind are searched, and when several match the
            // first one is taken.
            return EntityData.GetDispostapelBedarfVerursacher(man, belPosId, Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher.Fertigungsauftrag).FirstOrDefault();
        }

        /// <summary>
        /// Builds the batch in memory only; Execute saves it. Its Dispotermin is today and its
        /// Dispowoche is the calendar week of that date.
        /// </summary>
        private static Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelItem CreateDispoStapel(
            Renlarex.OfficeLine.Engine.Mandant man,
            BelegPosition                    belPos
        )
        {
            string stapelkennung = BedarfsDeckerDispoStapel.GetStappelKennung(belPos.Parent.Belegdatum);
            var dispoStapel = man.MainDevice.Entities.PpsDispostapel.Create(stapelkennung, man.Id);
            dispoStapel.Mandant = man.Id;
            dispoStapel.Stapelkennung = stapelkennung;
            dispoStapel.Dispotermin = DateTime.Now.Date;
            dispoStapel.Dispowoche = dispoStapel.DispoterminValue.Kalenderwoche();
            return dispoStapel;
        }

        private static Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem CreateDispoStapelPosition(
            Renlarex.OfficeLine.Engine.Mandant man,
            string stapelkennung,
            BelegPosition belPos,
            bool setTan
        )
        {
            int tan = 0;
            // Without setTan the ID stays 0; the only call here passes true.
            if (setTan) tan = man.MainDevice.GetTan("ELBELORPpsDispostapelPositionen", man.Id);
            var dispoStapelPos = man.MainDevice.Entities.PpsDispostapelPositionen.Create(tan, man.Id);
            dispoStapelPos.State = Renlarex.OfficeLine.Data.Entities.EntityDataState.New;
            dispoStapelPos.Mandant = man.Id;
            dispoStapelPos.Stapelkennung = stapelkennung;

            var liefertermin = belPos.BedarfsdeckerLiefertermin();
            if (liefertermin != belPos.Liefertermin) liefertermin = belPos.Liefertermin;
            // Artikelnummer is assigned only further down, so the line's own article number is
            // used here.
            dispoStapelPos.Endtermin = liefertermin.AddKarenzDays(man, belPos.Artikelnummer, true);
            // Endwoche is derived from Endtermin, so both must change together.
            dispoStapelPos.Endwoche = dispoStapelPos.EndterminValue.Kalenderwoche();

            var wbz = belPos.ArtikelVariant(man).Wiederbeschaffungszeit ?? 0;
            // Starttermin goes back Wiederbeschaffungszeit working days from Endtermin and is then
            // passed through FeiertagManager.GetValidDatum. A missing value counts as 0, so the
            // start is then just the end date after that check.
            dispoStapelPos.Starttermin = new Integration.Feiertage.BusinessLogic.FeiertagManager(man).GetValidDatum(dispoStapelPos.Endtermin.GetValueOrDefault().AddWorkingDays(man, wbz * -1), wbz, -1);
            dispoStapelPos.Startwoche = dispoStapelPos.StartterminValue.Kalenderwoche();

            dispoStapelPos.Terminierung = 0;

            dispoStapelPos.Artikelnummer = belPos.Artikelnummer;
            dispoStapelPos.AuspraegungID = belPos.AuspraegungsHandle;
            dispoStapelPos.Matchcode     = belPos.Matchcode;
            // Variante comes from the resource head for the article, its variant and the
            // document's A0Konto.
            dispoStapelPos.Variante      = Integration.Pps.PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(man, belPos.Artikelnummer, belPos.AuspraegungsHandle, belPos.Parent.A0Konto);
            return dispoStapelPos;
        }

        /// <summary>
        /// The causer is only created in memory here and is saved by Execute.
        /// </summary>
        private static Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherItem CreateDispoStapelPositionVerursacher(
            Renlarex.OfficeLine.Engine.Mandant man,
            Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem dispostapelPos,
            int belPosId
        )
        => man.MainDevice.Entities.DispostapelPositionenVerursacher.Create(1, dispostapelPos.ID, 0, belPosId, 0, man.Id);

        #endregion
    }
}
