/*
 * Links a sales document position to a purchase-order position so that its demand is covered by a
 * purchase. Prepare finds the purchase position, from an earlier link or by loading the stored
 * purchase position, or builds a new purchase document for the article's supplier. It then adjusts
 * that position's quantity, delivery date and cause entry, and keeps the position in the sales
 * position's property bag. Execute takes the position back from the bag, so it must run after
 * Prepare on the same position object. It then validates and saves the purchase document.
 */
using Renlarex.Core.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Feiertage.BusinessLogic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using System;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Beleg = Renlarex.OfficeLine.Wawi.BelegEngine.Beleg;
using SOL = Renlarex.OfficeLine;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic.BedarfsDecker
{
    public class BedarfsDeckerEk : IBedarfsDecker
    {
        public BedarfsDeckerEk()
        {
        }        

        public Enums.BedarfsdeckerModus BedarfsdeckerModus => Enums.BedarfsdeckerModus.Bestellung;

        public void Prepare(SOL::Engine.Mandant man, BelegPosition belPos)
        {
            try
            {
                BelegPosition lkParent = null;
                var artLief = DataAccess.EntityData.GetArtikelLieferantItem(man, belPos);
                var wbz = DataAccess.EntityData.GetArtkelWiederbeschaffungszeit(man, belPos, artLief);

                BedarfsDeckerRefItem bdref = null;
                // Only positions that already have a handle can carry an earlier link, so a new
                // position always starts with a fresh purchase position. The in-memory link is
                // tried before the stored one.
                if (belPos.Handle > 0)
                {
                    bdref = Extensions.BelegExt.GetBedarfsDeckerRefItem(belPos, true) ??
                            DataAccess.BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, belPos, true);
                    if (bdref?.Mode == Enums.BedarfsdeckerModus.Bestellung)
                        lkParent = GetBelegPosition(man, bdref, belPos);
                }
                
                var neu = new BedarfsDeckerRefItem()
                {
                    Uuid = belPos.BelPosUuid(),
                    BelPosId = belPos.BelPosIdNowOrNew(),
                    MengeBasis = 0m
                };
                neu.SetMode(man, Enums.BedarfsdeckerModus.Bestellung);

                // Records whether the purchase position was just created. A created position
                // starts at quantity 0, so it must not have an old quantity subtracted.
                var neuePos = lkParent == null;
                if (neuePos)
                    lkParent = CreateBelegPosition(man, belPos);
                
                SetBelegPositionBedarfsdeckerEkPos(belPos, lkParent);

                // Applies only the change in demand to a reused purchase position. Example: the
                // old link held 5 and the parent holds 5; the new demand is 8, so the parent
                // becomes 5 + 8 − 5 = 8.
                lkParent.MengeBasis += belPos.BedarfsdeckerMengeBasis();
                if (bdref != null && !neuePos)
                    lkParent.MengeBasis -= bdref.MengeBasis;

                lkParent.RefreshMenge(true);

                // The delivery date is the purchase document date plus the replenishment time in
                // working days, then passed through the holiday manager's date check.
                lkParent.Liefertermin = new FeiertagManager(man)
                    .GetValidDatum(lkParent.Parent.Belegdatum.AddWorkingDays(man, wbz),
                        wbz, 1, true);
                lkParent.Lieferwoche = lkParent.Liefertermin.Kalenderwoche();

                if (lkParent.VerursacherCollection == null)
                    lkParent.VerursacherCollection = new BelegPositionVerursacherCollection();

                BelegPositionVerursacher bpVerursacher = null;
                // Looks for an existing cause entry for this sales position so that repeated
                // Prepare calls update one entry instead of adding duplicates.
                var vfnd = lkParent.VerursacherCollection.FirstOrDefault(
                    x =>
                        x.VerursacherHandle == belPos.BelPosIdNowOrNew() &&
                        x.VerursacherTyp == DispositionBedarfsverursacher.Artikel);

                if (vfnd != null)
                    bpVerursacher = vfnd;

                if (bpVerursacher == null)
                {
                    bpVerursacher = new BelegPositionVerursacherMitUid()
                    {
                        VerursacherHandle = belPos.BelPosIdNowOrNew(),
                        VerursacherTyp = DispositionBedarfsverursacher.Artikel,
                        ReferenzHandle = belPos.VorgangspositionsHandleNew,
                        Uuid = belPos.BelPosUuid()
                    };
                    lkParent.VerursacherCollection.Add(bpVerursacher);
                }

                // The cause entry gets the purchase position's whole base quantity, not just this
                // position's demand.
                bpVerursacher.MengeBasis = lkParent.MengeBasis;
                
                neu.MengeBasis = belPos.BedarfsdeckerMengeBasis();
                // The link's date is the purchase delivery date plus grace days for the article.
                neu.Liefertermin = lkParent.Liefertermin.AddKarenzDays(man, lkParent.Artikelnummer);
                belPos.SetBedarfsDeckerRefItem(neu);   
                // bdref may be null here when the position had no handle or no stored link.
                belPos.SetBedarfsDeckerRefItem(bdref, true);                
            }
            catch (Exception ex)
            {
                // Exceptions are logged and rethrown unchanged, so callers still see the failure.
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        public void Execute(SOL::Engine.Mandant man, BelegPosition belPos)
        {
            var autoImportSeqSaveEnabled = false;
            try
            {
                // No stored purchase position means Prepare was not run on this object, and the
                // call fails with error 25020.
                var ed = GetBelegPositionBedarfsdeckerEkPos(belPos) ??
                         throw new SOL::Shared.OfficeLineException(25020, "Bestellposition (Bedarfsdecker) ermmitteln fehlgeschlagen.");

                var neuerB = ed.Parent;

                neuerB.Calculate(true);
                neuerB.Renumber();

                if (ed.VerursacherCollection != null && ed.VerursacherCollection.Any())
                {
                    // Cause entries of article type with handle 0 are matched to this sales
                    // position by a case-insensitive UUID comparison. Only matches are
                    // synchronized with the position's handle and process-position handle. Entries
                    // of other classes are skipped.
                    ed.VerursacherCollection.Where(p =>
                            p.VerursacherTyp == DispositionBedarfsverursacher.Artikel &&
                            p.VerursacherHandle == 0)
                        .ForEach(
                            v =>
                            {
                                var vwUid = v as BelegPositionVerursacherMitUid;
                                if (vwUid != null)
                                {
                                    if (string.Equals(vwUid.Uuid, belPos.BelPosUuid(), StringComparison.InvariantCultureIgnoreCase))
                                        Helpers.BelegHelper.SynchBelegVerursacherPosWawi(vwUid, belPos.Handle,
                                            belPos.VorgangspositionsHandle);
                                }
                            });
                }
                
                if (!neuerB.Validate())
                    throw new SOL::Shared.OfficeLineException(25020, neuerB.Errors.GetDescriptionSummary());

                // When sequential saving is set to -1, it is switched to 0 for this save. The flag
                // makes the finally block restore -1 only when this method changed it.
                if (man.PropertyManager.PropertiesAllUsers.AuftragsbearbeitungSequentielleSpeicherung == -1)
                {
                    autoImportSeqSaveEnabled = true;
                    man.PropertyManager.PropertiesAllUsers.AuftragsbearbeitungSequentielleSpeicherung = 0;
                }

                // A failed save throws with the document's error summary; unlike the other errors,
                // no error number is passed.
                if (!neuerB.Save())
                    throw new SOL::Shared.OfficeLineException(neuerB.Errors.GetDescriptionSummary());

            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                if (autoImportSeqSaveEnabled)
                    man.PropertyManager.PropertiesAllUsers.AuftragsbearbeitungSequentielleSpeicherung = -1;
            }
        }
        /// <summary>
        /// Returns the purchase position stored by Prepare, or null if none is stored.
        /// </summary>
        public object GetBedarfsdeckerInstance(BelegPosition belPos)
        {
            return GetBelegPositionBedarfsdeckerEkPos(belPos);
        }

        #region Methoden/Funktionen/...
        /// <summary>
        /// Reads the purchase position from the property bag under a fixed key. Returns null when
        /// the key is absent, and the cast throws if the stored object is not a BelegPosition.
        /// </summary>
        private static BelegPosition GetBelegPositionBedarfsdeckerEkPos(BelegPosition belPos)
        {
            BelegPosition rd = null;
            if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerEKPos"))
                rd =
                    (BelegPosition)
                        belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerEKPos"];
            return rd;
        }

        /// <summary>
        /// Overwrites any earlier value under the same key that GetBelegPositionBedarfsdeckerEkPos
        /// reads.
        /// </summary>
        private static void SetBelegPositionBedarfsdeckerEkPos(BelegPosition belPos, BelegPosition ekPos)
        {
            belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerEKPos"] = ekPos;
        }

        /// <summary>
        /// Builds a new purchase document for the article's main supplier, falling back to the last
        /// supplier, and throws if neither is set. The position is added to that document, which
        /// Prepare later reaches through the position's Parent for its date.
        /// </summary>
        private BelegPosition CreateBelegPosition(SOL::Engine.Mandant man, BelegPosition belPos)
        {
            var b = new Beleg(man, Erfassungsart.Einkauf);

            b.Initialize("EBB", DateFunctions.AppDate, DateFunctions.ManJahr);

            b.Bearbeiter = belPos.Parent.Bearbeiter;

            var hLief = belPos.ArtikelVariant(man).Hauptlieferant;
            if (string.IsNullOrWhiteSpace(hLief))
                hLief = belPos.ArtikelVariant(man).LetzterLieferant;

            if (string.IsNullOrWhiteSpace(hLief))
                throw new SOL::Shared.OfficeLineException(25020, "Lieferant kann nicht ermittelt werden.");

            b.SetKonto(hLief);

            // The exchange rate is the current monthly mean for the document's currency and
            // period.
            b.Fremdwaehrungskurs = man.WaehrungsManager.GetWaehrung(b.Wkz).GetRate(man.Id, b.Periode,
                WaehrungskursTyp.AktuellesMonatsMittel);

            var p = new BelegPosition(b);
            p.Initialize(Positionstyp.Artikelposition);
            p.SetArtikel(belPos.Artikelnummer, belPos.AuspraegungsHandle);
            // The quantity starts at zero because Prepare adds the demand afterwards.
            p.MengeBasis = 0;
            p.RefreshMenge(true);

            b.Positionen.Add(p);

            return p;
        }

        /// <summary>
        /// Prefers a purchase position already in the property bag from an earlier Prepare, then
        /// loads the purchase document by the stored position id. Returns null when the id is 0 or
        /// the document is not found.
        /// </summary>
        private BelegPosition GetBelegPosition(SOL::Engine.Mandant man, BedarfsDeckerRefItem refItem, BelegPosition belPos)
        {
            var rd = GetBelegPositionBedarfsdeckerEkPos(belPos);
            if (rd != null)
                return rd;
            
            if (refItem.BelPosIdEinkauf == 0)
                return null;

            var b = Helpers.BelegHelper.GetEkBeleg(man, refItem.BelPosIdEinkauf);

            if (b == null)
                return null;

            // First throws if the loaded document has no position with the stored id.
            rd = b.Positionen.First(x => x.Handle == refItem.BelPosIdEinkauf);

            return rd;
        }

        #endregion Methoden/Funktionen/...
    }
}
