/*
 * Turns a pre-order document into a document of its target type and saves it. Initialize must run
 * first, because Prepare and Execute read Mandant, Vorbestellbeleg and Errors without checks.
 * Prepare transforms the source, adjusts dates and fields on the result, and queues it in Belege.
 * Execute then saves every queued document and collects failed saves as protocol items. Prepare
 * records exceptions in Errors and carries on, whereas Execute rethrows, so a throw while saving
 * stops the remaining documents and skips writing any protocol items.
 */
#region using

using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Telrirel.Helper;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Vorbestellbeleg;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;

using System;
using System.Collections.Generic;
using System.Linq;

#endregion

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Builders
{
    public class VerfuegbarkeitBuildBeleg
    {
        public Mandant                     Mandant           { get; private set; }
        public Vorbestellbeleg.Vorbestellbeleg Vorbestellbeleg { get; private set; }
        public ApplicationStateInfo        Errors            { get; internal set; }

        /// <summary>
        /// Filled by Prepare and read by Execute; each Prepare call appends one more document.
        /// </summary>
        public List<Beleg>                 Belege              { get; set; } = new List<Beleg>();
        public List<ELBELORProtokollItem>      ProtokollItems      = new List<ELBELORProtokollItem>();


        public void Initialize(
            Mandant                     man,
            Vorbestellbeleg.Vorbestellbeleg vorbestellbeleg,
            ApplicationStateInfo        errors
        )
        {
            Mandant           = man;
            Vorbestellbeleg   = vorbestellbeleg;
            Errors            = errors;
        }

        public void Prepare()
        {
            try
            {
                // Removes earlier protocol entries of this type for the source document before a
                // new transform, so failures from a previous run do not remain.
                ELBELORProtokollData.Delete(Mandant, -1, 250204101, $"BelegID = {Vorbestellbeleg.BelId}");

                var belegZiel = BelegHelper.TransformBeleg(
                    Mandant,
                    Erfassungsart.Wawi,
                    Vorbestellbeleg.BelId,
                    Vorbestellbeleg.Zielbelegart,
                    new ApplicationContext { ApplicationDate = DateTime.Now, IsLegacyClient = true }
                );

                // A null result becomes an exception, so the catch below records it instead of
                // Belege receiving null.
                if (belegZiel == null) throw new NullReferenceException("Ziel-Beleg");

                SetBelegdetails(belegZiel);

                // Beleg merken
                Belege.Add(belegZiel);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AddException(e);
            }
        }

        public void Execute()
        {
            Belege.ForEach(b =>
            {
                try
                {
                    // Speichern
                    var config = new BelegHelperBehaviourConfiguration
                    {
                        BelegSaveConfiguration = new BelegSaveBehaviourConfiguration
                        {
                            AbbruchBeiWarnung = true,
                            RecalcBeforeSave  = true
                        }
                    };

                    // A false result is recorded with the document's error summary as its text.
                    // Only exceptions leave the loop, and the collected items are inserted after
                    // every document has been saved.
                    if (!BelegHelper.SaveBeleg(Mandant, b, config))
                        ProtokollItems.Add(new ELBELORProtokollItem
                        {
                            BelegID      = b.HandleReferenzbeleg,
                            ConnID       = -1,
                            ProtokollTyp = 250204101,
                            FehlerText   = b.Errors.GetDescriptionSummary()
                        });
                }
                catch (Exception e)
                {
                    TraceLog.LogException(e);

                    throw;
                }
            });

            ProtokollItems.ForEach(p => ELBELORProtokollData.Insert(Mandant, p));
        }

        /// <summary>
        /// Moves dates in the past to today: an article line dated yesterday gets today, while
        /// lines dated today or later and other line types keep their date. Bearbeiter is copied
        /// only when it is not blank, and the user property is set to -1 only when the document has
        /// it.
        /// </summary>
        private void SetBelegdetails(
            Beleg beleg
        )
        {
            // Bearbeiter setzen
            if (!string.IsNullOrWhiteSpace(Vorbestellbeleg.Bearbeiter)) beleg.Bearbeiter = Vorbestellbeleg.Bearbeiter;

            // Liefertermin Positionen
            foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel && p.Liefertermin.Date < DateTime.Now.Date))
                pos.SetLiefertermin(DateTime.Now.Date);

            // Liefertermin Beleg
            if (beleg.Liefertermin < DateTime.Now.Date) beleg.SetLiefertermin(DateTime.Now.Date, false);

            // Kommissionier-Freigabe
            if (beleg.UserProperties.Contains("USER_KommissionierFreigabe")) beleg.UserProperties["USER_KommissionierFreigabe"].Value = -1;
        }
    }
}
