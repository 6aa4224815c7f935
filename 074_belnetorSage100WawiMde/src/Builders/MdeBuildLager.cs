/*
 * Turns the article positions of a prepared MDE document into stock location bookings and saves
 * them under one stock job. Initialize reads the merge switch. Preparing builds one
 * LagerplatzBuchungContainer per reference or per group of references and stores it on each
 * reference under the parameter "Lagerbuchung". Executing saves the collected list and its collis,
 * and Executed reports the booking handles and writes job and booking handles back to the
 * references. Lagerbuchungen is the state these steps share, and the status update reads LagerJob,
 * which Executing assigns.
 */
namespace belnetor.Sage100.Wawi.Mde.Builders
{
    using Renlarex.Core.Data;
    using belnetor.Mde;
    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Integration.Extensions;
    using belnetor.Sage100.Integration.Lager;
    using belnetor.Sage100.Integration.Logging;
    using belnetor.Sage100.Wawi.Mde.Helpers;
    using belnetor.Shared;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Wawi.LagerEngine;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Builder für Buchungen des Lagerplatzes.
    /// </summary>
    public class MdeBuildLager : MdeBuildBase
    {

        /// <summary>
        /// Assigned by Executing when still null; UpdateReferenzenStatus reads its JobHandle, so
        /// the status update depends on Executing having run.
        /// </summary>
        public LagerJob LagerJob { get; protected set; }


        public LagerFunctions LagerFunctions { get; set; }


        /// <summary>
        /// Collectionschicht für aus Belegposition-Referenzen erzeugten Lagerbuchungen.
        /// </summary> 
        public List<LagerplatzBuchungContainer> Lagerbuchungen { get; set; } = new List<LagerplatzBuchungContainer>();

        /// <summary>
        /// Read from the command parameter MergeMode in Initialize; when true, Preparing combines
        /// references into one booking per grouping key instead of one booking per reference.
        /// </summary>
        private bool _mergeMode;

        protected LagerJob GetLagerJob()
        {
            // The MDE capturer is preferred as the job's user; a blank or whitespace value falls
            // back to the document's Bearbeiter.
            var benutzer = string.IsNullOrWhiteSpace(VorbereiteterBeleg.MdeErfasser) ? VorbereiteterBeleg.Bearbeiter : VorbereiteterBeleg.MdeErfasser;

            var lagerJob1 = LagerbuchungProvider.CreateLagerJob(Mandant, Mandant.GetMitarbeiternummer(benutzer));
            // A missing Belegdatum becomes DateTime's default value, and only the date part is
            // kept.
            lagerJob1.Erfassungsdatum = VorbereiteterBeleg.Belegdatum.GetValueOrDefault().Date;
            lagerJob1.Standardtext = MdeBelegart.Standardtext;
            lagerJob1.Memo = string.Format(Properties.Resources.MemoMdeErfasser, VorbereiteterBeleg.MdeErfasser);

            return lagerJob1;
        }

        /// <summary>
        /// Builds at most one booking for a group of references. The first entry's position
        /// supplies the article, variant, target location, origin location and tracking flags for
        /// the whole group, while every reference contributes its own quantity item.
        /// </summary>
        private void PrepareLagerplatzBuchung(IEnumerable<MdeBelegPositionReferenz> posRefsGroup, bool forceSameLpUmbuhung)
        {
        
            if (posRefsGroup == null)
                return;
            if (!posRefsGroup.Any())
                return;

            var ersterEintrag = posRefsGroup.First();
            // Serial numbers and batches are reset when BitOperations.IsTrue reports value 2 as
            // not set on the position's Nachweispflicht or Chargenpflicht; a null flag counts as
            // 0.
            var resetSerienNr = !BitOperations.IsTrue(ersterEintrag.Parent.Nachweispflicht.GetValueOrDefault(), 2);
            var resetCharge = !BitOperations.IsTrue(ersterEintrag.Parent.Chargenpflicht.GetValueOrDefault(),  2);

            // The quantity's own location is the origin location, which is 0 when null, while each
            // added item carries its position's LagerPlatzID.
            var menge = new MengePositionItem() { LagerPlatzId = ersterEintrag.Parent.HerkunftsLPKennung.GetValueOrDefault() };
            posRefsGroup.ForEach(p => menge.Add(p.ToMengePositionItem(p.Parent.LagerPlatzID, resetCharge, resetSerienNr)));

            // Articles without stock keeping only get a warning: no booking is stored, and their
            // references get no Lagerbuchung parameter, so UpdateReferenzenStatus sets no
            // BelPosIdELBELOR for them.
            if (!ersterEintrag.Parent.ArtikelItem.Lagerfuehrung)
            {
                AfterExecuteWarnings.Add($"Lagerbuchung für Artikel {ersterEintrag.Parent.Artikelnummer}:{ersterEintrag.Parent.AuspraegungID} nicht erforderlich, da keine Lagerführung.");
                return;
            }

            // When the provider returns null, the group is dropped without a warning.
            var buchung = LagerbuchungProvider.CreateLagerbuchung(Mandant, ersterEintrag.Parent.Parent.Belegkennzeichen, ersterEintrag.Parent.ArtikelItem, ersterEintrag.Parent.ArtikelVariantenItem, menge, ersterEintrag.Parent.LagerPlatzID, forceSameLpUmbuhung, VorbereiteterBeleg.Belegdatum.GetValueOrDefault().Date, VorbereiteterBeleg.Belegjahr.GetValueOrDefault(), IsNullMengeAllowed);
            if (buchung == null)
                return;

            // Reference text, prices and collis are taken from the first reference only.
            AddDetails(ersterEintrag, buchung);
            Lagerbuchungen.Add(buchung);

            // Storing the booking on each reference lets UpdateReferenzenStatus later copy the
            // saved BuchungsHandle back to it.
            posRefsGroup.ForEach(p => {
                p.SetParameter("Lagerbuchung", buchung);
                PreparePosRefPaletten(p, buchung);
            });
        }

        /// <summary>
        /// Hook for derived builders, called once per reference after its booking exists; it is
        /// empty here.
        /// </summary>
        protected virtual void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, LagerplatzBuchungContainer buchung)
        {
        }

        public override void Initialize(Renlarex.OfficeLine.Engine.Mandant man, short belegjahr, MdeBeleg mdeBeleg, Renlarex.OfficeLine.Shared.ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
            LagerFunctions = new LagerFunctions(man, mdeBeleg.Belegdatum.GetValueOrDefault().Date, belegjahr);

            _mergeMode = ConversionHelper.ToBoolean(Expression.GetParameter(MdeBelegart.Command, "MergeMode"));
        }

        protected override bool SecurityValidation()
        {
            if (!base.SecurityValidation()) return false;
            // Beyond the base checks, the device must hold a valid licence for the trading MDE
            // app; if it does not, validation returns false.
            if (!SecurityHelper.LicValidDevice(Mandant, Errors, "mobile Datenerfassung Handel", belnetor.Mde.SecurityParameter.SecurityApps.MdeHandelLok, VorbereiteterBeleg.MachineID, MdeUser)) return false;
            return true;
        }

        protected override void Preparing()
        {
            // Exceptions are recorded in Errors instead of being thrown; bookings added to
            // Lagerbuchungen before the exception stay in the list.
            try
            {
                // wenn mit Merging - dann gruppieren
                if (_mergeMode)
                {
                    // References of article positions are grouped by article, variant, target
                    // location, origin location and the OnlineKommissionierung flag. Example: two
                    // references for the same article and variant, both moving from origin 3 to
                    // location 7 with the flag false, form one group and so one booking with two
                    // quantity items, while a third with origin 4 gets its own booking.
                    var posRefGroups = VorbereiteterBeleg.Positionen
                                          .Where(p => p.PosType == MdePositionsType.Artikelnummer)
                                          .SelectMany(p => p.Referenzen)
                                          .GroupBy(k => new { k.Parent.Artikelnummer, k.Parent.AuspraegungID, k.Parent.LagerPlatzID, k.Parent.HerkunftsLPKennung, forceSameLPUmbuchung = k.Parent.GetParameter<bool>("OnlineKommissionierung") });

                    foreach (var t in posRefGroups)
                        PrepareLagerplatzBuchung(t.AsEnumerable(), t.Key.forceSameLPUmbuchung);
                }
                else
                {
                    // Without merging, one booking per reference; as in merge mode, the
                    // same-location transfer flag is the OnlineKommissionierung value.
                    foreach (var posRef in VorbereiteterBeleg.Positionen.Where(p => p.PosType == MdePositionsType.Artikelnummer).SelectMany(p => p.Referenzen))
                        PrepareLagerplatzBuchung(new MdeBelegPositionReferenz[] { posRef }, posRef.Parent.GetParameter<bool>("OnlineKommissionierung"));
                }
            }
            catch (Exception ex)
            {
                Errors.AddException(ex);
            }

        }


        protected override void Executing()
        {
            // A job that is already set is reused; otherwise one is created from the document's
            // user and date.
            LagerJob = LagerJob ?? GetLagerJob();
            // Both out results are discarded; Errors is handed to the provider.
            LagerbuchungProvider.SaveLagerbuchungen(Mandant, Lagerbuchungen, LagerJob, false, Errors, out _, out _);

            // Collis are saved only for bookings that received a non-zero BuchungsHandle.
            foreach (var lbuchung in Lagerbuchungen.Where(b => b.BuchungsHandle != 0))
                ColliManager.SaveCollis(lbuchung);
        }

        protected override void Executed()
        {
            // Each booking yields one result, including any booking whose handle is still 0.
            Lagerbuchungen.ForEach(b => BelegResults.Add(new MdeBelegResult(MdeResultTyp.Lagerbuchung, b.BuchungsHandle.ToString())));
            UpdateReferenzenStatus();
        }



    /// <summary>
    /// The booking's reference text is the reference's own Referenznummer, or else the document's.
    /// A blank value or one containing "&lt;diverse&gt;" in any letter case is skipped, and if both
    /// are skipped the booking's Referenz is left as it is.
    /// </summary>
    private void AddDetails(MdeBelegPositionReferenz posRef, LagerplatzBuchungContainer buchung)
        {
            if (!string.IsNullOrWhiteSpace(posRef.Referenznummer) && !posRef.Referenznummer.ToUpper().Contains("<diverse>".ToUpper()))
                buchung.Referenz = posRef.Referenznummer;
            else if (!string.IsNullOrWhiteSpace(posRef.Parent.Parent.Referenznummer) && !posRef.Parent.Parent.Referenznummer.ToUpper().Contains("<diverse>".ToUpper()))
                buchung.Referenz = posRef.Parent.Parent.Referenznummer;

            ChangePreis(posRef, buchung);

            // Collis are attached here before saving; Executing saves them once the booking has a
            // handle.
            ColliManager.AddCollis(posRef, buchung);            
        }

        private void ChangePreis(MdeBelegPositionReferenz posRef, LagerplatzBuchungContainer buchung)
        {
            // Prices are applied only when the document type has a non-zero MitPreis and a
            // positive Bestandswirkung.
            if (MdeBelegart.MitPreis == 0 || !(MdeBelegart.Bestandswirkung > 0))
                return;
            if (!posRef.Parent.Einzelpreis.HasValue && !posRef.Parent.Gesamtpreis.HasValue)
                return;

            // A positive unit price sets Einzelpreis and derives Einstandspreis from the stock
            // quantity: a unit price of 2.5 and a MengeLager of 4 give 10.
            if (posRef.Parent.Einzelpreis.GetValueOrDefault() > 0)
            {
                buchung.Einzelpreis = posRef.Parent.Einzelpreis.GetValueOrDefault();
                buchung.Einstandspreis = posRef.Parent.Einzelpreis.GetValueOrDefault() * buchung.MengeLager;
            }

            // A positive total price overrides that Einstandspreis: with a Gesamtpreis of 12, the
            // example above ends at 12 while Einzelpreis stays 2.5.
            if (posRef.Parent.Gesamtpreis.GetValueOrDefault() > 0)
                buchung.Einstandspreis = posRef.Parent.Gesamtpreis.GetValueOrDefault();
        }

        /// <summary>
        /// References are marked only when the refreshed document counts as processed; otherwise
        /// nothing is written.
        /// </summary>
        private void UpdateReferenzenStatus()
        {
            VorbereiteterBeleg.RefreshIstVerarbeitet(Autoverarbeiten);

            if (VorbereiteterBeleg.IstVerarbeitet)
            {
                // The stock job handle serves as both the document id and the document number.
                VorbereiteterBeleg.BelIdELBELOR = LagerJob.JobHandle;
                VorbereiteterBeleg.BelegnummerELBELOR = LagerJob.JobHandle.ToString();

                // All references of the flattened positions are updated, including those that
                // produced no booking; only references with a stored booking get a position id.
                var flat = VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen);
                foreach (var referenz in flat)
                {
                    var lbuchung = referenz.GetParameter<LagerplatzBuchungContainer>("Lagerbuchung");
                    referenz.IstVerarbeitet = VorbereiteterBeleg.IstVerarbeitet;
                    referenz.BelIdELBELOR = VorbereiteterBeleg.BelIdELBELOR;
                    referenz.BelegnummerELBELOR = VorbereiteterBeleg.BelegnummerELBELOR;
                    if (lbuchung != null)
                        referenz.BelPosIdELBELOR = lbuchung.BuchungsHandle;
                }
            }
        }




    }
}
