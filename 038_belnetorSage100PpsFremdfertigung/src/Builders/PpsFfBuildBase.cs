/*
 * Holds the common run sequence for outside-manufacturing builders. Initialize stores the mandant
 * and error container, reads three document-code lists from mandant properties, takes the document
 * from the parameter bag key "AbfBeleg" and stores a PPS variant on each position of type 1.
 * Prepare runs the Preparing and Prepared hooks. Execute runs Executing inside a database
 * transaction and Executed after the commit. Print runs Printing. All four record exceptions in
 * Errors instead of throwing. ParameterBag must be set before Initialize, and Initialize must run
 * before every other member, since they all use Beleg, Mandant or Errors.
 */
using System;
using System.Linq;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegEngine;


using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Integration.BuildEngine;

namespace belnetor.Sage100.Pps.Fremdfertigung.Builders
{
    /// <summary>
    /// Subclasses supply their behaviour by overriding the empty hook methods. The public methods
    /// keep the fixed order of the hooks and the error handling around them.
    /// </summary>
    public abstract class PpsFfBuildBase
        : IPpsFfBuildEngine
    {
        public Mandant Mandant
        {
            get;
            private set;
        }

        /// <summary>
        /// Never null after Initialize, which puts a new instance in place of a null argument.
        /// Prepare, Execute and Print report failures only here, so callers must check it after
        /// each step.
        /// </summary>
        public ApplicationStateInfo Errors
        {
            get;
            internal set;
        }

        public Message Message
        {
            get;
            set;
        }

        public bool Autoverarbeiten
        {
            get;
            set;
        }

        public bool TrotzWarnungSpeichern
        {
            get;
            set;
        }

        public ParameterBag ParameterBag
        {
            get;
            set;
        }

        /// <summary>
        /// Holds the raw text of mandant property 250202401. PpsFfBuildFa splits it into single
        /// codes, so one property can list several document codes.
        /// </summary>
        public string BelegKennzeichenBestellend
        {
            get;
            private set;
        }

        public string BelegKennzeichenLiefernd
        {
            get;
            private set;
        }

        public string BelegKennzeichenLieferndOhneMek
        {
            get;
            private set;
        }

        public Beleg Beleg
        {
            get;
            private set;
        }

        public Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg FaBelegResult { get; } = new Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg();

        public void Initialize(Renlarex.OfficeLine.Engine.Mandant man, ApplicationStateInfo errors)
        {
            Mandant = man;
            Errors = errors ?? new ApplicationStateInfo();
            BelegKennzeichenBestellend = ConversionHelper.ToString(man.PropertyManager.GetValue(250202401));
            BelegKennzeichenLiefernd = ConversionHelper.ToString(man.PropertyManager.GetValue(250202402));
            BelegKennzeichenLieferndOhneMek = ConversionHelper.ToString(man.PropertyManager.GetValue(250202403));

            // A missing bag and a missing key both leave Beleg null and end in the exception
            // below.
            if (ParameterBag != null && ParameterBag.ExistParameter("AbfBeleg"))
                Beleg = ParameterBag.ObjectValues["AbfBeleg"] as Beleg;

            if (Beleg == null)
                throw new ArgumentNullException("Abf-Beleg nicht übergeben.");

            // Caches the variant on each position of type 1, so Validate and
            // PpsFfBuildFa.PrepareFaBeleg can read it without another lookup. An empty or
            // whitespace value marks a position that has no variant.
            foreach (var pos in Beleg.Positionen.Where(x => x.Positionstyp == (Renlarex.OfficeLine.Wawi.Tools.Positionstyp)1))
            {
                pos.GARRITIXProperties.StringValues["abaPpsVarianteFf"] = PpsRessourcenProvider.GetPpsVarianteFf(Mandant, pos.Artikelnummer, pos.AuspraegungsHandle, pos.Parent.A0Konto, null);
            }
        }

        /// <summary>
        /// Returns true when the document has no positions of type 1. Otherwise it returns whether
        /// Beleg.Errors is empty at this point.
        /// </summary>
        public virtual bool Validate()
        {
            int anzahlArt = Beleg.Positionen.Count(x => x.Positionstyp == (Renlarex.OfficeLine.Wawi.Tools.Positionstyp)1);
            if (anzahlArt > 0)
            {
                int fertigungsartikel = 0;
                int noneFertigungsArt = 0;
                foreach (var pos in Beleg.Positionen.Where(x => x.Positionstyp == (Renlarex.OfficeLine.Wawi.Tools.Positionstyp)1))
                {
                    string variantePps = pos.GARRITIXProperties.ExistParameter("abaPpsVarianteFf")
                                         ? pos.GARRITIXProperties.StringValues["abaPpsVarianteFf"]
                                         : "";
                    if (string.IsNullOrWhiteSpace(variantePps))
                        noneFertigungsArt++;
                    else
                        fertigungsartikel++;

                }

                return Beleg.Errors.Count <= 0;
            }

            return true;
        }

        /// <summary>
        /// An exception in Preparing also skips Prepared. The exception is recorded in Errors
        /// rather than propagated.
        /// </summary>
        public virtual void Prepare()
        {
            try
            {
                Preparing();
                Prepared();
            }
            catch (Exception exc)
            {
                Errors.AddException(exc);
            }
        }

        protected virtual void Preparing()
        {
        }

        protected virtual void Prepared()
        {
        }

        protected virtual void Executing()
        {
        }

        protected virtual void Executed()
        {
        }

        public void Execute()
        {
            // Stays true only while a transaction is open and not yet committed, so finally rolls
            // back only in that state. An exception from Executing causes a rollback, but one from
            // Executed does not, because the commit has already happened.
            bool tranactionBeginn = false;
            try
            {
                // Errors left from Initialize or Prepare stop execution before any transaction is
                // opened.
                if (Errors.NumberOfErrors > 0)
                    return;

                Mandant.MainDevice.GenericConnection.BeginTransaction();
                tranactionBeginn = true;

                var conn = Mandant.MainDevice.RealConnection();
                var trans = Mandant.MainDevice.RealTransaction();

                // Subclass work runs between BeginTransaction and CommitTransaction, so everything
                // it writes is committed or rolled back together.
                Executing();

                Mandant.MainDevice.GenericConnection.CommitTransaction();
                tranactionBeginn = false;

                Executed();
            }
            catch (Exception exc)
            {
                Errors.AddException(exc);
            }
            finally
            {
                if (tranactionBeginn)
                    Mandant.MainDevice.GenericConnection.RollbackTransaction();
            }
        }

        protected virtual void Printing()
        { }

        public void Print()
        {
            try
            {
                // Exceptions from the Printing hook are recorded in Errors, as in Prepare and
                // Execute.
                Printing();
            }
            catch (Exception exc)
            {
                Errors.AddException(exc, true);
            }
        }

        public bool LicenseValid()
        {
            // Licence checks run silently by default unless the document bag sets
            // "belnetorSilentMode".
            bool silentMode = true;
            // The bag value is read from ShortValues and converted to a bool, which replaces the
            // default.
            if (Beleg.Bag.ExistParameter("belnetorSilentMode"))
                silentMode = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Beleg.Bag.ShortValues["belnetorSilentMode"]);
            // Errors is passed to the licence check, so any report of the reason goes there and
            // not through the return value.
            if (!Tools.HatLizenzFremdfertigungErweitert(this.Mandant, silentMode, this.Errors))
                return false;
            return true;
        }

        public void Dispose()
        {
        }
    }
}
