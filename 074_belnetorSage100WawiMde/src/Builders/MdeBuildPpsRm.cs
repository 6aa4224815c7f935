/*
 * Turns the article positions of a prepared MDE document into PPS feedback entries for production
 * orders and saves them. Initialize derives the feedback type from the document's
 * Belegkennzeichen, rejects every type except 2, 6 and 7, and reads the command switches.
 * Preparing checks or reactivates each referenced order, then builds one Rueckmeldung per
 * reference or per group and stores it on each reference under "Rueckmeldung". Executing saves the
 * list and its collis, and Executed ends reactivated orders, reports the feedback handles and
 * writes the handles back to the references.
 */
namespace belnetor.Sage100.Wawi.Mde.Builders
{
    using Renlarex.Core.Data;
    using belnetor.Mde;
    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Integration.Extensions;
    using belnetor.Sage100.Integration.Logging;
    using belnetor.Sage100.Integration.Pps;
    using belnetor.Sage100.Wawi.Mde.Helpers;
    using belnetor.Sage100.Wawi.Mde.PreBuilders;
    using belnetor.Sage100.Wawi.Mde.Properties;
    using belnetor.Shared;
    using belnetor.Shared.Data;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
    using Renlarex.OfficeLine.Shared;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public class MdeBuildPpsRm : MdeBuildBase, IMdeBuildEnginePps
    {
        /// <summary>
        /// Feedback type derived in Initialize; only 2, 6 or 7 pass the check there.
        /// </summary>
        internal short RmType;

        /// <summary>
        /// True unless the command parameter IgnoreReactivateFaIfRequired is set; ReactivateFaBeleg
        /// uses it to decide whether a finished order is reactivated or rejected.
        /// </summary>
        public bool ReactivateFaIfRequired { get; set; }
        public FaBeendenMode FaBeendenModus { get; set; }

        /// <summary>
        /// Both flags come from command parameters and set the matching user fields on feedback of
        /// type 2 or 7.
        /// </summary>
        public bool IstRuesten { get; private set; }
        public bool IstZusatzVerbrauch { get; private set; }

        /// <summary>
        /// Collectionschicht für aus Belegposition-Referenzen erzeugte Rückmeldungen.
        /// </summary>
        public List<Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung> Rueckmeldungen { get; set; } = new List<Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung>();
        /// <summary>
        /// Collects the orders prepared for ending during Preparing; Executed calls
        /// BeendenReactivated on it after saving.
        /// </summary>
        public FaBelegManager FaBelegManager { get; } = new FaBelegManager();

        protected bool IstKorrekturBuchung;

        /// <summary>
        /// Read from the command parameter MergeMode; when true, Preparing builds one feedback
        /// entry per grouping key instead of one per reference.
        /// </summary>
        private bool _mergeMode;

        protected RueckmeldungenContainerToDelete rmsToDelete = new RueckmeldungenContainerToDelete();

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);

            var erlaubteRmTypen = new short[] { 2, 6, 7 };

            RmType = PpsKonstanten.RueckmeldungsTypFromKennzeichen(mdeBeleg.Belegkennzeichen);

            // Any other type stops initialization with an exception before the command switches
            // and the pre-builder pipeline are set.
            if (!erlaubteRmTypen.Contains(RmType))
            {
                throw new ArgumentOutOfRangeException(string.Format("Rückmeldungstyp '{0}' nicht unterstützt. (Nur '{1}' zulässig.)", RmType, string.Join(", ", erlaubteRmTypen)));
            }

            ReactivateFaIfRequired = !ConversionHelper.ToBoolean(Expression.GetParameter(MdeBelegart.Command, "IgnoreReactivateFaIfRequired"));
            // The short parameter value is cast directly to FaBeendenMode.
            FaBeendenModus = (FaBeendenMode) ConversionHelper.ToInt16(Expression.GetParameter(MdeBelegart.Command, "FaBeendenModus"));

            IstKorrekturBuchung = ConversionHelper.ToBoolean(Expression.GetParameter(MdeBelegart.Command, "IstKorrekturBuchung"));


            IstRuesten = ConversionHelper.ToBoolean(Expression.GetParameter(MdeBelegart.Command, "IstRuesten"));
            
            IstZusatzVerbrauch = ConversionHelper.ToBoolean(Expression.GetParameter(MdeBelegart.Command, "IstZusatzVerbrauch"));
            _mergeMode = ConversionHelper.ToBoolean(Expression.GetParameter(MdeBelegart.Command, "MergeMode"));

            PreBuilders = PrebilderPipelineFactory.GetPipeline(MdeBelegart);
        }

        protected override bool SecurityValidation()
        {
            if (!base.SecurityValidation()) return false;
            // Beyond the base checks, the device must hold a valid licence for the production MDE
            // app.
            if (!SecurityHelper.LicValidDevice(Mandant, Errors, "mobile Datenerfassung Produktion", belnetor.Mde.SecurityParameter.SecurityApps.MdeProduktion, VorbereiteterBeleg.MachineID, MdeUser)) return false;

            return true;
        }


        protected override void Preparing()
        {
            try
            {
                // The order named on the document header is prepared for ending first; each
                // reference's order is prepared again in the loops below.
                PpsHelper.PrepareFaBeenden(Mandant, FaBelegManager, VorbereiteterBeleg.FaBelID, FaBeendenModus, false);
                // wenn mit Merging - dann gruppieren
                if (_mergeMode)
                {
                    var posRefGroups = VorbereiteterBeleg.Positionen
                                          .Where(p => p.PosType == MdePositionsType.Artikelnummer)
                                          .SelectMany(p => p.Referenzen)
                                          .GroupBy(k => new { FaBelId = k.ReferenzBelID.GetValueOrDefault(), k.Parent.Artikelnummer, k.Parent.AuspraegungID, k.Parent.LagerPlatzID });

                    foreach (var group in posRefGroups)
                    {
                        PpsHelper.PrepareFaBeenden(Mandant, FaBelegManager, group.Key.FaBelId, FaBeendenModus, false);
                        // The order is checked or reactivated before its feedback is built, so a
                        // finished order is either reopened or causes a throw here.
                        ReactivateFaBeleg(group.Key.FaBelId);
                        var posRefs = group.AsEnumerable();

                        // The deletion hook runs before the new feedback is built from the same
                        // references.
                        PrepareRueckmeldungen2Delete(posRefs);
                        PrepareRueckmeldung(posRefs);
                    }
                }
                else
                {
                    foreach (var posRef in VorbereiteterBeleg.Positionen.Where(p => p.PosType == MdePositionsType.Artikelnummer).SelectMany(p => p.Referenzen))
                    {
                        PpsHelper.PrepareFaBeenden(Mandant, FaBelegManager, posRef.ReferenzBelID, FaBeendenModus, false);
                        ReactivateFaBeleg(posRef.ReferenzBelID.GetValueOrDefault());

                        PrepareRueckmeldungen2Delete(new MdeBelegPositionReferenz[] { posRef });
                        PrepareRueckmeldung(new MdeBelegPositionReferenz[] { posRef });
                    }
                }
            }
            catch (Exception ex)
            {
                // The first exception ends preparation for all remaining groups; feedback already
                // added stays in Rueckmeldungen.
                Errors.AddException(ex);
            }
        }

        protected override void Executing()
        {
            // All collected feedback is saved in one call.
            RueckmeldungProvider.SaveRueckmeldungen(Mandant, Rueckmeldungen );

            // Collis are saved only for feedback that received a non-zero RueckmeldungsHandle.
            foreach (var rm in Rueckmeldungen.Where(b => b.RueckmeldungsHandle != 0))
                ColliManager.SaveCollis(rm);
        }

        protected override void Executed()
        {
            try
            {
                // A failure while ending reactivated orders becomes a warning, so results and
                // reference status are still written.
                FaBelegManager.BeendenReactivated(Mandant, false);
            }
            catch (Exception ex)
            {
                AfterExecuteWarnings.Add(ex.Message);
            }

            Rueckmeldungen.ForEach(r => BelegResults.Add(new MdeBelegResult(MdeResultTyp.PPSRueckmeldung, r.RueckmeldungsHandle.ToString())));
            UpdateReferenzenStatus();
        }

        /// <summary>
        /// Hook for derived builders, called with the same references just before their feedback is
        /// built; it is empty here.
        /// </summary>
        protected virtual void PrepareRueckmeldungen2Delete(IEnumerable<MdeBelegPositionReferenz> referenzen)
        {
        }

        /// <summary>
        /// Hook for derived builders, called once per counted reference after its feedback exists;
        /// it is empty here.
        /// </summary>
        protected virtual void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung rm)
        {
        }

        /// <summary>
        /// Finds a user field by name, ignoring case through ToLower, and sets its value. A missing
        /// field is logged and raised as an OfficeLineException, which ends up in Errors when this
        /// is called during Preparing.
        /// </summary>
        public static void SetRueckmeldungUserfieldValue(Mandant man, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung rm, string fieldName, ValueType fieldValue)
        {
            var feldwert = rm.UserFieldsItem(man).UserDefinedFields.FirstOrDefault(f => f.Field.ToLower() == fieldName.ToLower());
            if (feldwert == null)
            {
                var message = "Benutzerfeld '" + fieldName + "' der PPS-Rückmeldung ist nicht vorhanden.";
                TraceLog.LogError(message);
                throw new OfficeLineException(OfficeLineError.vPpsRueckmeldungUserDefinedFieldsNotComplete, message);
            }

            feldwert.Value = fieldValue;
        }


        /// <summary>
        /// With reactivation allowed, the manager decides whether the order needs reopening;
        /// otherwise an order that is already finished throws and stops preparation.
        /// </summary>
        private void ReactivateFaBeleg(int faBelId)
        {
            if (ReactivateFaIfRequired)
            {
                FaBelegManager.ReactivateIfRequired(Mandant, faBelId);
            }
            else
            {
                if (FertigungsAuftragProvider.AuftragBeendet(Mandant, faBelId))
                {
                    throw new OfficeLineException(OfficeLineError.vPpsRueckmeldungUserDefinedFieldsNotComplete , string.Format("Fertigungsauftrag {0} ist bereits beendet.", faBelId));
                }
            }
        }

        private void PrepareRueckmeldung(IEnumerable<MdeBelegPositionReferenz> refs)
        {
            if (refs == null)
                return;
            if (!refs.Any())
                return;

            // When null quantities are not allowed, references with a MengeBasis of 0 are left out
            // of the quantity and the per-reference steps, so they get no Rueckmeldung parameter.
            var werteRefs = IsNullMengeAllowed ? refs : refs.Where(b => b.MengeBasis != 0);

            var ersterEintrag = werteRefs.First();
            // The quantity and its items use the position's LagerPlatzID.
            var menge = new MengePositionItem
            {
                LagerPlatzId = ersterEintrag.Parent.LagerPlatzID
            };

            werteRefs.ForEach(p => menge.Add(p.ToMengePositionItem(p.Parent.LagerPlatzID)));

            // An order id of 0, which includes a null ReferenzBelID, throws before any feedback is
            // created.
            if (ersterEintrag.ReferenzBelID.GetValueOrDefault() == 0)
                throw new OfficeLineException(string.Format("Fertigungauftrag {0} kann nicht ermittelt werden.", ersterEintrag.ReferenzBelID.GetValueOrDefault()));

            // When the provider returns null, the group is dropped without a warning.
            var rm = RueckmeldungProvider.CreateRueckmeldung(Mandant, ersterEintrag.ReferenzBelID.GetValueOrDefault(), RmType, ersterEintrag.Parent.ArtikelItem, ersterEintrag.Parent.ArtikelVariantenItem, menge, IsNullMengeAllowed);
            if (rm == null)
                return;

            // The employee number is resolved from the document's MDE capturer.
            rm.Mitarbeiternummer = PpsFunctions.Mitarbeiternummer(Mandant, ersterEintrag.Parent.Parent.MdeErfasser);

            // A position handle is set only when the reference names a position and the feedback
            // type is not 6.
            if (ersterEintrag.ReferenzBelPosID != 0 && rm.RueckmeldungTyp != 6)
                rm.BelegPositionsHandle = ersterEintrag.ReferenzBelPosID;

            if (IstRuesten || IstZusatzVerbrauch)
            {
                // The set-up and extra-consumption flags are applied only to feedback of type 2 or
                // 7; for type 6 they are ignored.
                var rmsMitRuestenUndVerbraucherOK = new short[] { 2, 7 };
                if (rmsMitRuestenUndVerbraucherOK.Contains(rm.RueckmeldungTyp))
                {
                    if (IstRuesten)
                        SetRueckmeldungUserfieldValue(Mandant, rm, "USER_IstRuesten", true);
                    if (IstZusatzVerbrauch)
                        SetRueckmeldungUserfieldValue(Mandant, rm, "USER_IstZusatzVerbrauch", true);
                }
            }

            BuildPpsData.SetMdePosReferenceToRm(ersterEintrag, rm);
            BuildPpsData.SetAbweichendesErfassungsdatum(ersterEintrag.Parent, rm);

            // The object value is overwritten on each pass, so with references A and B it holds B
            // afterwards; the Rueckmeldung parameter, the pallet hook and the collis are applied
            // to every counted reference.
            werteRefs.ForEach(r => {
                rm.GarritixProperties.ObjectValues["belnetorMdeBelegPositionReferenz"] = r;
                
                r.SetParameter("Rueckmeldung", rm);
                
                PreparePosRefPaletten(r, rm);
                
                ColliManager.AddCollis(r, rm);
            });

            // Feedback is added only after all the steps above have succeeded; an earlier
            // exception leaves it out of the list.
            Rueckmeldungen.Add(rm);
        }

        private void UpdateReferenzenStatus()
        {
            VorbereiteterBeleg.RefreshIstVerarbeitet(Autoverarbeiten);

            // References are updated only when the refreshed document counts as processed.
            if (VorbereiteterBeleg.IstVerarbeitet)
            {
                var flat = VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen);
                foreach (var referenz in flat)
                {
                    // References with stored feedback get its BelegHandle as document id and
                    // number and its RueckmeldungsHandle as position id; every reference gets the
                    // processed flag.
                    var rm = referenz.GetParameter<Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung>("Rueckmeldung");
                    if (rm != null)
                    {
                        referenz.BelIdELBELOR = rm.BelegHandle;
                        referenz.BelegnummerELBELOR = rm.BelegHandle.ToString();
                        referenz.BelPosIdELBELOR = rm.RueckmeldungsHandle;
                    }
                    referenz.IstVerarbeitet = VorbereiteterBeleg.IstVerarbeitet;
                }
            }

        }
    }
}
