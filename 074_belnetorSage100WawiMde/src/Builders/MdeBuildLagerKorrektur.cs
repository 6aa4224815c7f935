/*
 * Builds stock correction bookings for an MDE document, with the work chosen by KorrekturMode:
 * change only pallet quantities, withdraw the whole stock of each storage place, or withdraw
 * pallet stock. Initialize reads the withdrawal movement type and the mode from the command
 * parameters, so it must run before Preparing. Preparing groups the positions by article number,
 * variant and storage place and runs the mode's preparation once per group. It then calls the base
 * preparation in every mode except the pallet-quantity-only one. The pallet hooks are empty
 * virtual methods that derived builders can override.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Tools;
using belnetor.Mde;
using belnetor.Shared;
using ErrExtensions = belnetor.Sage100.Integration.Extensions.ErrorCollectionExtensions;
using Provider = belnetor.Sage100.Integration.Lager.LagerbuchungProvider;
using LagData = belnetor.Sage100.Integration.Lager.LagerbestandData;
using Container = belnetor.Sage100.Integration.Lager.LagerplatzBuchungContainer;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public class MdeBuildLagerKorrektur : MdeBuildLager
    {
        //==============================================
        #region Felder
        //==============================================
        protected string BewegungsartEntnahme;
        #endregion

        //==============================================
        #region Properties
        //==============================================
        protected KorrekturMode KorrekturMode { get; set; }
        #endregion

        //==============================================
        #region Basismethoden
        //==============================================

        private void PrepareLagerplatzBuchungEntnahme(MdeBelegPosition mdePos)
        {
            if (mdePos == null)
                return;

            // Reads the stock of the article and variant on this one storage place only. Each
            // returned quantity item becomes its own withdrawal booking.
            var lagbest = LagData.GetLagerBestand(Mandant, mdePos.ArtikelItem,
                                                  mdePos.AuspraegungID, new[] { mdePos.LagerPlatzID }, null, false);
            lagbest.ForEach(delegate(MengePositionItem m)
            {
                Container buchung = Provider.CreateLagerbuchung(Mandant, BewegungsartEntnahme,
                                                                mdePos.ArtikelItem, mdePos.ArtikelVariantenItem, m, mdePos.LagerPlatzID,
                                                                IsNullMengeAllowed);
                // When the provider returns no booking, that quantity item is skipped without an
                // error.
                if (buchung != null)
                {
                    // The booking date is the document date without its time part. A missing
                    // document date gives the default DateTime.
                    buchung.Bewegungsdatum = mdePos.Parent.Belegdatum.GetValueOrDefault().Date;
                    Lagerbuchungen.Add(buchung);
                    PrepareLagerplatzBuchungEntnahmePaletten(buchung);
                }
            });
        }

        protected virtual void PrepareLagerplatzBuchungEntnahmePaletten(Container buchung)
        {
        }

        protected virtual void PreparePalettenBestandEntnahme(MdeBelegPosition mdePos)
        {
        }

        protected virtual void PreparePalettenAendern(MdeBelegPosition mdePos)
        {
        }

        protected virtual void PreparePalettenBuchung(MdeBelegPositionReferenz posRef, Container buchung)
        {
        }

        #endregion

        //==============================================
        #region Methoden/Funktionen
        //==============================================

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);

            BewegungsartEntnahme = ConversionHelper.ToString(Expression.GetParameter(MdeBelegart.Command, "BewegungsartEntnahme"));
            var modus = ConversionHelper.ToInt16(Expression.GetParameter(MdeBelegart.Command, "KorrekturModus"));
            // An undefined number leaves KorrekturMode at its current value, which is the enum
            // default on a fresh instance.
            if (Enum.IsDefined(typeof (KorrekturMode), modus))
                KorrekturMode = (KorrekturMode) modus;

            // Checked after the mode is set, so a missing movement type is tolerated only when the
            // mode is NurNveMengeAendern.
            if (KorrekturMode != KorrekturMode.NurNveMengeAendern && string.IsNullOrWhiteSpace(BewegungsartEntnahme))
                throw new ArgumentNullException("BewegungsartEntnahme", "Parameter in Command nicht gesetzt.");
        }

        protected override void Preparing()
        {
            try
            {
                var query = from MdeBelegPosition p in VorbereiteterBeleg.Positionen
                            where p.PosType == MdePositionsType.Position
                            select new Tuple<string, int, int>(p.Artikelnummer, p.AuspraegungID, p.LagerPlatzID);
               
                // Tuples compare by value, so Distinct merges positions that share all three keys.
                // For example, three lines with the same article, variant and place yield one key
                // and one preparation.
                var pairs = query.Distinct();
                foreach (var key in pairs)
                {
                    // The first matching position stands in for the whole group. Its data alone
                    // drives the bookings for that key.
                    var mdePos = VorbereiteterBeleg.Positionen.First(
                        p => p.Artikelnummer == key.Item1 && p.AuspraegungID == key.Item2 && p.LagerPlatzID == key.Item3);

                    if(KorrekturMode == KorrekturMode.NurNveMengeAendern)
                        PreparePalettenAendern(mdePos);
                    if (KorrekturMode == KorrekturMode.LagerBestandKomplett)
                        PrepareLagerplatzBuchungEntnahme(mdePos);
                    if (KorrekturMode == KorrekturMode.PalettenBestandKomplett)
                        PreparePalettenBestandEntnahme(mdePos);
                }

                // In this mode only the pallet changes are prepared, and the base preparation is
                // skipped.
                if (KorrekturMode == KorrekturMode.NurNveMengeAendern)
                    return;
                base.Preparing();
            }
            catch (Exception e)
            {
                // The exception is recorded in Errors instead of being rethrown. Bookings added
                // before the failure stay in Lagerbuchungen.
                ErrExtensions.AddException(Errors, e, false);
            }
        }
        #endregion
    }
}
