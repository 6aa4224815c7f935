/*
 * Processes one captured mobile data entry document in a fixed order: Initialize, then Prepare,
 * then Execute, with Print optionally afterwards. Initialize loads the user, workstation, document
 * type, stock effect and articles, and works on a clone, VorbereiteterBeleg, so that Beleg keeps
 * the captured values. Prepare runs the pre-builder pipeline and the Preparing/Prepared hooks.
 * Execute runs the database work in one transaction, then prepares follow-up documents, runs the
 * Executed hooks and saves pictures and follow-ups after the commit. Errors and
 * AfterExecuteWarnings collect problems, and Execute's finally block writes them, or the processed
 * end date, back to the document.
 */
using Renlarex.Core.Data;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Message = Renlarex.OfficeLine.Wawi.Basic.Message;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public abstract partial class MdeBuildBase : IMdeBuildEngine, System.IDisposable, IMdeBuildEngineWithWarnings
    {

        #region Properties

        /// <summary>
        /// Aktueller Mandant
        /// </summary>
        public Mandant Mandant { get; private set; }

        /// <summary>
        /// Loaded in Initialize from the prepared document's MDE type code. Its flags, such as the
        /// no-operation flag, Sammelbeleg, print mode and follow-up type, steer Prepare, Execute,
        /// printing and follow-up creation.
        /// </summary>
        public MdeBelegart MdeBelegart { get; private set; }

        /// <summary>
        /// The document as passed in. Execute compares its keys with the prepared copy, and the
        /// Source* follow-up modes and two print modes use it instead of the prepared copy.
        /// </summary>
        public MdeBeleg Beleg { get; private set; }

        /// <summary>
        /// Clone made with Clone(true) in Initialize. All normalisation, quantity updates, status
        /// and error writes go to this copy.
        /// </summary>
        public MdeBeleg VorbereiteterBeleg { get; internal set; }

        /// <summary>
        /// Lagerwirkungsart
        /// </summary>
        public belnetor.Shared.Lagerwirkung Lagerwirkung { get; internal set; }

        /// <summary>
        /// MDE-Benuztzer
        /// </summary>
        public MdeUser MdeUser { get; private set; }

        /// <summary>
        /// MDE-Arbeitsplatz
        /// </summary>
        public MdeArbeitsplatz MdeArbeitsplatz { get; private set; }

        /// <summary>
        /// Error collection
        /// </summary>
        public ApplicationStateInfo Errors { get; internal set; }

        /// <summary>
        /// Warning collection
        /// </summary>
        public Message Message { get; set; } = new Message();

        /// <summary>
        /// Automatische Verarbeitung
        /// </summary>
        public bool Autoverarbeiten { get; set; }

        /// <summary>
        /// Trotz Warnung speichern
        /// </summary>
        public bool TrotzWarnungSpeichern { get; set; }

        /// <summary>
        /// Prüft ob Disponierung/Qualitätssicherung/Einlagerung bei 0-Menge noch Ignoriert wird
        /// </summary>
        public bool IsNullMengeAllowed { get; set; }

        /// <summary>
        /// Printer passed to the protocol print in Printing. This file never assigns it.
        /// </summary>
        public string PrinterBerichtMdeProtokoll { get; set; }

        /// <summary>
        /// Created fresh for the client in each Initialize call.
        /// </summary>
        public ColliManager ColliManager { get; private set; }

        /// <summary>
        /// Initialize replaces this list with the pipeline for the document type. Members
        /// implementing IPreBuilderExecutable get the Prepared/Executing/Executed callbacks;
        /// members implementing IPreBuilderWithWarnings add warnings in
        /// UpdateBelegStatusVerarbeitet.
        /// </summary>
        public List<IPreBuilder> PreBuilders { get; set; } = new List<IPreBuilder>();
        #endregion

        #region Members

        /// <summary>
        /// Gibt an ob nach dem Execute noch zu erledigende Arbeiten bestehen. 
        /// </summary>
        public List<string> AfterExecuteWarnings { get; private set; } = new List<string>();
        /// <summary>
        /// Stays OwnTransaction unless the document type's command names a defined enum value.
        /// PrepareFolgeBeleg reads it to pick the source document and the Soll flag.
        /// </summary>
        protected MdeFolgeBelegSaveMode FolgebelegSaveMode { get; set; } = MdeFolgeBelegSaveMode.OwnTransaction;

        /// <summary>
        /// Filled by PrepareFolgeBeleg after the commit and written by SaveFolgeBeleg under new
        /// keys.
        /// </summary>
        public List<MdeBeleg> FolgeBelege { get; } = new List<MdeBeleg>();

        /// <summary>
        /// Prepared Chargen in Insert If Not Exists 
        /// </summary>
        public Dictionary<string, ChargeItem> ChargenToInsertIfNotExists { get; } = new Dictionary<string, ChargeItem>();

        /// <summary>
        /// Prepared Seriennummer in Insert If Not Exists
        /// </summary>
        public Dictionary<string, SeriennummerItem> SeriennummernToInsertIfNotExists { get; } = new Dictionary<string, SeriennummerItem>();

        /// <summary>
        /// Belegresultate für Meldung
        /// </summary>
        public List<MdeBelegResult> BelegResults { get; } = new List<MdeBelegResult>();

        #endregion

        /// <summary>
        /// Must run before Prepare and Execute. A null errors argument is replaced by a new
        /// instance, so later AddException calls always have a target. Lookups run on the main
        /// device's connection and transaction.
        /// </summary>
        public virtual void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            Mandant = man;
            Beleg = mdeBeleg;
            // The clone is taken before any defaults are applied. Date, year, origin storage place
            // and article items are set only on VorbereiteterBeleg.
            VorbereiteterBeleg = mdeBeleg.Clone(true);
            VorbereiteterBeleg.VerarbeitetStartdatum = System.DateTime.Now;
            Autoverarbeiten = autoVerarbeiten;
            Errors = errors ?? new ApplicationStateInfo();

            // A blank capturer falls back to the current user's name. This goes to mdeBeleg after
            // the clone was made, so only the user lookup below and the original see it.
            if (string.IsNullOrWhiteSpace(mdeBeleg.MdeErfasser)) mdeBeleg.MdeErfasser = Mandant.Benutzer.Name;

            MdeUser = belnetor.Mde.MdeUserData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeBeleg.MdeErfasser, false);
            MdeArbeitsplatz = belnetor.Mde.MdeArbeitsplatzData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, mdeBeleg.Arbeitsplatz, true);
            MdeBelegart = belnetor.Mde.MdeBelegartData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), VorbereiteterBeleg.MdeBelegkennzeichen, true, Renlarex.OfficeLine.Engine.Data.MandantenTable.abaMdeBelegarten);
            // Runs before the date correction further down, so a missing document date is passed
            // here as the default DateTime.
            Lagerwirkung = BelegartHelper.GetLagerwirkung(man, MdeBelegart, VorbereiteterBeleg.Belegdatum.GetValueOrDefault().Date, VorbereiteterBeleg.Belegkennzeichen);

            IsNullMengeAllowed = MdeBelegartHelper.IsNullMengeAllowed(man, mdeBeleg.MdeBelegkennzeichen);

            ColliManager = new ColliManager(man);

            // Only article positions, or PosType 3001, that carry an article number are resolved.
            foreach (var p in VorbereiteterBeleg.PositionenFlattern().Where(p => (p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001) && !string.IsNullOrWhiteSpace(p.Artikelnummer)))
            {
                p.ArtikelItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, p.Artikelnummer, true);
                // The null-conditional makes the variant null when the article is missing. The
                // article check below then reports the article error first.
                p.ArtikelVariantenItem = p.ArtikelItem?.Varianten.Find(v => v.AuspraegungID == p.AuspraegungID);
                // For documents that move stock, a zero or null origin storage place defaults to
                // the position's storage place.
                if (Lagerwirkung != Lagerwirkung.Lagerneutral && p.HerkunftsLPKennung.GetValueOrDefault() == 0) p.HerkunftsLPKennung = p.LagerPlatzID;
                // These exceptions are not caught in Initialize and reach the caller. Prepare and
                // Execute, by contrast, record failures in Errors.
                if (p.ArtikelItem == null) throw new OfficeLineException(string.Format(Properties.Resources.MsgMdePositionPrefix, p.PosIndex, string.Format(Properties.Resources.ErrInvalidArtikel, p.Artikelnummer)));
                if (p.ArtikelVariantenItem == null) throw new OfficeLineException(string.Format(Properties.Resources.MsgMdePositionPrefix, p.PosIndex, string.Format(Properties.Resources.ErrInvalidArtikelVariant, p.AuspraegungID)));
            }

            if (!DateTimeHelper.IsValidDate(VorbereiteterBeleg.Belegdatum)) VorbereiteterBeleg.Belegdatum = System.DateTime.Today;
            // A null, zero or negative year falls back to DateFunctions.ManJahr.
            if (VorbereiteterBeleg.Belegjahr == null || VorbereiteterBeleg.Belegjahr <= 0) VorbereiteterBeleg.Belegjahr = DateFunctions.ManJahr;
            short tempFolgeBelegSaveMode = ConversionHelper.ToInt16(Expression.GetParameter(MdeBelegart.Command, BelegartProperties.MdeFolgeBelegModus));
            // Example: if the parameter converts to a number outside MdeFolgeBelegSaveMode, the
            // mode stays OwnTransaction.
            if (System.Enum.IsDefined(typeof(MdeFolgeBelegSaveMode), tempFolgeBelegSaveMode)) FolgebelegSaveMode = (MdeFolgeBelegSaveMode)tempFolgeBelegSaveMode;

            // Overwrites any PreBuilders list assigned before Initialize.
            PreBuilders = PrebilderPipelineFactory.GetPipeline(MdeBelegart);
        }

        /// <summary>
        /// Prepair. Check main input.
        /// </summary>
        public virtual void Prepare()
        {
            // No-operation document types skip all preparation. Execute then only sets the
            // processed status.
            if ((MdeBelegart.istVerarbeitenNOP ?? false)) return; /// trivial case
            // Errors is handed to the licence check, so any message it adds there can stop Execute
            // at its error count test.
            if (!SecurityValidation()) return;
            // Steps run in this order: each pre-builder's Process, Preparing, Prepared, then the
            // executable pre-builders' Prepared. The first exception skips the remaining steps and
            // is stored in Errors instead of being thrown.
            try
            {
                //Fill Belegart specific preprocessing data
                PreBuilders.ForEach(p => p.Process(this));
                //Mde Parametercheck
                Preparing();
                Prepared();
                //Handle Pre-Execute-Commands
                PreBuilders.Where(p => p is IPreBuilderExecutable)
                           .ForEach(p => (p as IPreBuilderExecutable).Prepared());
            }
            catch (System.Exception ex)
            {
                Errors.AddException(ex);
            }
        }

        /// <summary>
        /// Derived classes can override this to add checks. Returning false makes Prepare stop
        /// before the pipeline.
        /// </summary>
        virtual protected bool SecurityValidation()
        {
            if (!SecurityHelper.LicValid(Mandant, Errors, "mobile Datenerfassung",
                                                          belnetor.Mde.SecurityParameter.SecurityApps.Mde_Erfassung)) return false;
            return true;
        }

        /// <summary>
        /// Hook for derived classes, called after the pre-builders' Process and before Prepared.
        /// </summary>
        protected virtual void Preparing()
        {
        }

        protected virtual void Prepared()
        {
        }

        /// <summary>
        /// Runs inside the transaction, after charges and serial numbers are inserted and after the
        /// executable pre-builders' Executing, so its database work is rolled back on failure.
        /// </summary>
        virtual protected void Executing()
        {
        }

        /// <summary>
        /// Runs after the commit, so database work here is no longer covered by the rollback.
        /// </summary>
        virtual protected void Executed()
        {
        }

        /// <summary>
        /// The transaction spans the inserts, the hooks, the quantity and result updates and the
        /// status update. Everything after CommitTransaction runs outside it.
        /// </summary>
        public void Execute()
        {
            // This path returns before the try block, so neither the finally block below nor any
            // error writing runs for no-operation types.
            if ((MdeBelegart.istVerarbeitenNOP ?? false))
            {
                UpdateBelegStatusVerarbeitet();
                return;/// trivial case
            }
            // Set back to false right after the commit, so a failure in the post-commit steps does
            // not try to roll back committed work.
            var transactionActive = false;
            try
            {
                // Returning here still runs the finally block. Errors are copied and written with
                // UpdateError, and no rollback happens because no transaction was started.
                if (Errors.NumberOfErrors > 0) return;
                // In automatic mode warnings block processing too. Interactive runs continue with
                // warnings only.
                if (Autoverarbeiten && Errors.NumberOfWarnings > 0) return;

                //Db Transaction required
                Mandant.MainDevice.GenericConnection.BeginTransaction();
                transactionActive = true;

                //Insert with exist check 
                ChargeData.InsertIfNotExists(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), ChargenToInsertIfNotExists.Values);
                // Both inserts take the Values of their dictionaries, so entries with the same
                // string key are inserted once.
                SeriennummerData.InsertIfNotExists(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), SeriennummernToInsertIfNotExists.Values);

                //Execute-Preparation
                PreBuilders.Where(p => p is IPreBuilderExecutable)
                           .ForEach(p => (p as IPreBuilderExecutable).Executing());

                Executing();

                // If any step changed the prepared document's key, the original key is restored
                // before throwing. The rollback then discards the work, and the finally block
                // writes the errors under the original key.
                if (VorbereiteterBeleg.SessionID != Beleg.SessionID
                    || VorbereiteterBeleg.MdeBelID != Beleg.MdeBelID
                    || VorbereiteterBeleg.MachineID != Beleg.MachineID)
                {
                    VorbereiteterBeleg.SessionID = Beleg.SessionID; /// Original Key setzen.
                    VorbereiteterBeleg.MdeBelID = Beleg.MdeBelID;
                    VorbereiteterBeleg.MachineID = Beleg.MachineID;
                    throw new System.InvalidOperationException("VorbereiteterBeleg Key inconsistancy");
                }

                // Aktuelle Errors zum Beleg kopieren
                if (Errors.Count > 0) VorbereiteterBeleg.Errors = Errors.ToErrorCollection();
                else
                {
                    // Quantities and target document results are written only when Errors is
                    // empty. Otherwise the errors are only attached to the document.
                    RefreshMengeVerarbeitet();
                    UpdateSollBelegResults();
                }
                if (!VorbereiteterBeleg.IgnoreSetStatusVerarbeitet) UpdateBelegStatusVerarbeitet();

                Mandant.MainDevice.GenericConnection.CommitTransaction();
                transactionActive = false;

                // Steps from here on run after the commit: follow-up preparation, the Executed
                // hooks, pictures and follow-up saving. An exception here is recorded, but the
                // committed data stays.
                PrepareFolgebeleg();
                Executed();

                //Execute-Preparation
                PreBuilders.Where(p => p is IPreBuilderExecutable)
                           .ForEach(p => (p as IPreBuilderExecutable).Executed());

                SavePictures();
                SaveFolgeBeleg();
            }
            catch (System.Exception ex)
            {
                // Exceptions never leave Execute. Callers read Errors or the document's error
                // collection instead.
                Errors.AddException(ex);
            }
            finally
            {
                // Replaces the document's error collection with the current contents of Errors,
                // including exceptions caught above.
                VorbereiteterBeleg.Errors = Errors.ToErrorCollection();
                if (transactionActive) Mandant.MainDevice.GenericConnection.RollbackTransaction();
                // Runs after the commit or rollback, outside any transaction started here.
                UpdateBelegResults();

                /// Write execute warnings to DB after update ErrorCollections
                short errorIndex = 1;
                // errorIndex starts at 1. Example: an error-free run whose follow-up save failed
                // has an empty collection, so errorIndex becomes 0, one warning is appended and
                // UpdateError receives 0.
                if (AfterExecuteWarnings.Count > 0)
                {
                    if (!VorbereiteterBeleg.Errors.Any()) errorIndex = 0;
                    AfterExecuteWarnings.ForEach(e => VorbereiteterBeleg.Errors.AppendWarning(25020, e));
                }

                // Any error or appended warning leads to UpdateError. The end date is stored only
                // when the collection is empty.
                if (VorbereiteterBeleg.Errors.Count > 0) MdeBelegeData.UpdateError(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg, errorIndex);
                else
                {
                    VorbereiteterBeleg.VerarbeitetEndedatum = System.DateTime.Now;
                    MdeBelegeData.UpdateVerarbeitetDatum(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg);
                }
            }
        }

        /// <summary>
        /// Does nothing in KeinDruck mode, or when PrepareDruckBeleg returns null or a document
        /// without positions.
        /// </summary>
        protected virtual void Printing()
        {
            if (MdeBelegart.BerichtMdeProtokollDruckModus.GetValueOrDefault() == BerichtMdeProtokollDruckModus.KeinDruck) return;
            var docBeleg = PrepareDruckBeleg();
            if (docBeleg == null || !docBeleg.Positionen.Any()) return;

            belnetor.Sage100.Wawi.Mde.Print.BelegPrintFunctions.PrintMdeBeleg(Mandant, docBeleg, this.PrinterBerichtMdeProtokoll, true, false);
        }

        /// <summary>
        /// Returns null to suppress printing. It returns Beleg itself for VerarbeitungDruck and
        /// ZielbelegDruck; otherwise it saves and returns a new print document built from the
        /// prepared copy.
        /// </summary>
        private MdeBeleg PrepareDruckBeleg()
        {
            // A Sammelbeleg whose memo contains "SourceMdeBeleg:", ignoring case, is not printed.
            if (MdeBelegart.IstSammelbeleg && ConversionHelper.ToString(VorbereiteterBeleg.Memo).ToLower().Contains("SourceMdeBeleg:".ToLower())) return null;
            // Both Zielbeleg print modes require a nonzero ZielbelegDrucken on the captured
            // document; a null value counts as 0.
            if (MdeBelegart.BerichtMdeProtokollDruckModus == BerichtMdeProtokollDruckModus.ZielbelegDruck && (Beleg.ZielbelegDrucken ?? 0) == 0) return null;
            if (MdeBelegart.BerichtMdeProtokollDruckModus == BerichtMdeProtokollDruckModus.ZielbelegDruckMitKeinemOderHandeingabeBeleg
                && ((Beleg.ZielbelegDrucken ?? 0) == 0)) return null;

            // These two modes print the captured document as it is, without saving anything.
            if (MdeBelegart.BerichtMdeProtokollDruckModus == BerichtMdeProtokollDruckModus.VerarbeitungDruck
                || MdeBelegart.BerichtMdeProtokollDruckModus == BerichtMdeProtokollDruckModus.ZielbelegDruck)
            {
                if (!Beleg.Positionen.Any()) return null;
                return Beleg;
            }

            if (!VorbereiteterBeleg.Positionen.Any()) return null;

            // Example: a type flagged both as sales and purchase ends with MDE, because the
            // purchase test runs last. A type with neither flag keeps MDL.
            string docBelegkennzeichen = "MDL";
            if (MdeBelegart.IstVKBeleg) docBelegkennzeichen = "MDV";
            if (MdeBelegart.IstEKBeleg) docBelegkennzeichen = "MDE";

            // MdeBelID 0 together with TableMode.NewKeys gives the print copy its own key, so the
            // processed document is not overwritten.
            var docBeleg = VorbereiteterBeleg.Clone(true);
            docBeleg.MdeBelID = 0;
            var docBelegart = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), docBelegkennzeichen, true, Renlarex.OfficeLine.Engine.Data.MandantenTable.abaMdeBelegarten);
            docBeleg.MdeBelegkennzeichen = docBelegart.Kennzeichen;
            docBeleg.MdeBelegart = docBelegart.Bezeichnung;
            docBeleg.Belegkennzeichen = docBelegart.StandardBelegartKennzeichen;
            docBeleg.Belegart = docBelegart.StandardBelegartBezeichnung;
            docBeleg.IstSammelbeleg = false;

            docBeleg.IstBearbeitet = true;
            docBeleg.IstVerarbeitet = true;

            docBeleg.Memo = "Druckbeleg zu MDE-Beleg " + VorbereiteterBeleg.ToMdeBelegKeyParameterString();

            // References on the print copy are reset to zero processed quantity and not processed.
            docBeleg.PositionenFlattern().ForEach(p => p.Referenzen.ForEach(r =>
            {
                r.MengeVerarbeitet = 0m;
                r.IstVerarbeitet = false;
            }));

            MdeBelegeData.Save(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), docBeleg, TableMode.NewKeys);
            return docBeleg;
        }

        /// <summary>
        /// Does nothing unless the prepared document is marked processed. Even after that early
        /// return, the finally block stores an end date. Print exceptions are attached to the
        /// document and written, not thrown.
        /// </summary>
        public void Print()
        {
            try
            {
                if (!VorbereiteterBeleg.IstVerarbeitet) return;
                VorbereiteterBeleg.GedrucktStartdatum = System.DateTime.Now;
                Printing();
            }
            catch (System.Exception ex)
            {
                VorbereiteterBeleg.Errors.AddException(ex, true, true);
                MdeBelegeData.UpdateError(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg);
            }
            finally
            {
                VorbereiteterBeleg.GedrucktEndedatum = System.DateTime.Now;
                MdeBelegeData.UpdateGedrucktDatum(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg);
            }
        }

        /// <summary>
        /// Also used for no-operation types outside any transaction. Pre-builder warnings are
        /// appended with code 25020, and errors are written only if the collection is not empty.
        /// </summary>
        private void UpdateBelegStatusVerarbeitet()
        {
            VorbereiteterBeleg.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
            VorbereiteterBeleg.StatusDatum = System.DateTime.Now;
            MdeBelegeData.UpdateBelegStatusVerarbeitet(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg, Autoverarbeiten);

            PreBuilders.Where(p => p is IPreBuilderWithWarnings)
                      .ForEach(p =>
                      {
                          (p as IPreBuilderWithWarnings).AfterExecuteWarnings.ForEach(w => VorbereiteterBeleg.Errors.AppendWarning(25020, w));
                      });

            if (VorbereiteterBeleg.Errors.Count > 0) MdeBelegeData.UpdateError(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg);

        }

        /// <summary>
        /// A failure here becomes error 25020 on the document, and the status is written again, so
        /// Execute's finally block can go on.
        /// </summary>
        private void UpdateBelegResults()
        {
            VorbereiteterBeleg.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
            VorbereiteterBeleg.StatusDatum = System.DateTime.Now;
            try
            {
                MdeBelegeData.UpdateBelegResults(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg);
            }
            catch (System.Exception ex)
            {
                VorbereiteterBeleg.Errors.AppendError(25020, ex.Message);
                MdeBelegeData.UpdateBelegStatusVerarbeitet(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg, Autoverarbeiten);
            }
        }

        /// <summary>
        /// Called only on error-free runs inside the transaction. It writes processed quantities
        /// back to the target document and stores it in the history.
        /// </summary>
        private void UpdateSollBelegResults()
        {
            /// Sollbelegmenge zurückschreiben
            MdeBelegeData.UpdateSollBelegMengeVerarbeitet(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg, Autoverarbeiten);
            MdeBelegeData.SaveSollbelegToHistorie(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), VorbereiteterBeleg);
        }

        /// <summary>
        /// Example: a reference with 2 already processed and Menge 3 becomes 5. With a second
        /// reference at 1, the position gets 6. The position value is recomputed from its
        /// references, not added to.
        /// </summary>
        private void RefreshMengeVerarbeitet()
        {
            foreach (var p in VorbereiteterBeleg.PositionenFlattern())
            {
                foreach (var r in p.Referenzen)
                {
                    r.MengeVerarbeitet = r.MengeVerarbeitet.GetValueOrDefault() + r.Menge;
                }
                p.MengeVerarbeitet = p.Referenzen.Sum(b => b.MengeVerarbeitet.GetValueOrDefault());
            }
        }

        /// <summary>
        /// No follow-up is created when the type names none or the document is a Sammelbeleg.
        /// </summary>
        private void PrepareFolgebeleg()
        {
            if (string.IsNullOrEmpty(MdeBelegart.MdeFolgeBelegart) || VorbereiteterBeleg.IstSammelbeleg) return;
            PrepareFolgeBeleg(MdeBelegart.MdeFolgeBelegart);
        }

        /// <summary>
        /// The follow-up MDE document of the given type: a copy of the captured (Source*) or the prepared document as
        /// actual or target document (FolgebelegSaveMode), saved under new keys by SaveFolgeBeleg.
        /// </summary>
        private void PrepareFolgeBeleg(string mdeFolgeBelegart)
        {
            // The three Source* modes copy the captured Beleg; every other mode copies the
            // prepared document.
            var source = FolgebelegSaveMode == MdeFolgeBelegSaveMode.SourceBelegToIstBeleg || FolgebelegSaveMode == MdeFolgeBelegSaveMode.SourceBelegToSollBeleg
                         || FolgebelegSaveMode == MdeFolgeBelegSaveMode.SourceBelegToSollBelegWithAllDetails ? Beleg : VorbereiteterBeleg;
            var folgeBeleg = source.Clone(true);
            folgeBeleg.MdeBelID = 0;
            folgeBeleg.MdeBelegkennzeichen = mdeFolgeBelegart;
            // Only the two ...ToIstBeleg modes produce an actual document. Example: OwnTransaction
            // yields IstSollBeleg true.
            folgeBeleg.IstSollBeleg = FolgebelegSaveMode != MdeFolgeBelegSaveMode.SourceBelegToIstBeleg && FolgebelegSaveMode != MdeFolgeBelegSaveMode.VorbereiteterBelegToIstBeleg;
            folgeBeleg.IstVerarbeitet = false;
            FolgeBelege.Add(folgeBeleg);
        }

        /// <summary>
        /// The first failed save skips the remaining follow-ups. Its message becomes an
        /// AfterExecuteWarning, which Execute's finally block writes as warning 25020.
        /// </summary>
        public void SaveFolgeBeleg()
        {
            try
            {
                FolgeBelege.ForEach(m => belnetor.Mde.MdeBelegeData.Save(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), m, TableMode.NewKeys));
            }
            catch (System.Exception ex)
            {
                AfterExecuteWarnings.Add(ex.Message);
            }
        }
        /// <summary>
        /// Runs only for processed documents that are not Sammelbelege. Each picture gets one key
        /// entry per distinct positive reference document id. A document without positions uses its
        /// header id, which may be 0.
        /// </summary>
        private void SavePictures()
        {
            if (VorbereiteterBeleg.IstSammelbeleg || !VorbereiteterBeleg.IstVerarbeitet) return;
            foreach (var item in VorbereiteterBeleg.Bilder)
            {
                // Verursachertyp aus Belegart bzw. Beleg ( Fremdexport > Beleg)
                item.VerursacherTyp = MdeBelegart.BildVerursacherTyp;

                if (VorbereiteterBeleg.Positionen.Any()) // Normal
                {
                    foreach (var badId in VorbereiteterBeleg.PositionenFlattern()
                                                 .SelectMany(p => p.Referenzen)
                                                 .Where(r => r.BelIdELBELOR.GetValueOrDefault() > 0)
                                                 .Select(r => r.BelIdELBELOR.GetValueOrDefault())
                                                 .Distinct()
                                                 .ToList())
                    {
                        item.VerursacherKeys.Add(badId, new List<int>());
                    }
                }
                else item.VerursacherKeys.Add(VorbereiteterBeleg.BelIdELBELOR.GetValueOrDefault(), new List<int>()); // Wareneingang

                // For a picture bound to a capture position, matching top-level positions add
                // their reference position ids. The indexer finds its key because those reference
                // document ids were added above.
                if (item.MdeBelPosID != 0)
                {
                    // Position bei Erfassungsbeleg
                    foreach (var refe in VorbereiteterBeleg.Positionen
                                                        .Where(m => m.Mandant == item.Mandant && m.MachineID == item.MachineID
                                                        && m.MdeBelID == item.MdeBelID && m.MdeBelPosID == item.MdeBelPosID)
                                                 .SelectMany(p => p.Referenzen)
                                                 .Where(r => r.BelIdELBELOR.GetValueOrDefault() > 0 && r.BelPosIdELBELOR.GetValueOrDefault() > 0))
                    {
                        item.VerursacherKeys[refe.BelIdELBELOR.GetValueOrDefault()].Add(refe.BelPosIdELBELOR.GetValueOrDefault());
                    }
                }
            }

            // evtl.Unterschrift-Bild einfügen
            Helpers.BuildData.InsertUnterschrift(Mandant, VorbereiteterBeleg, MdeBelegart.BildVerursacherTyp);
            // evtl. QRCode-Bild erzeugen
            Helpers.BuildData.InsertBilder(Mandant, VorbereiteterBeleg);
        }

        /// <summary>
        /// Requires a nonzero ZielbelegDrucken, ReferenzBelID and ZielbelegFortsetzenModus. Because
        /// of the early return on a zero or null id, the else branch below runs only for a negative
        /// ReferenzBelID.
        /// </summary>
        public void CheckUpdateZielBelegDrucken()
        {
            if ((VorbereiteterBeleg.ZielbelegDrucken ?? 0) == 0) return;
            if ((VorbereiteterBeleg.ReferenzBelID ?? 0) == 0) return;
            if ((MdeBelegart.ZielbelegFortsetzenModus ?? 0) == 0) return;
            List<MdeBeleg> zielBelege = new();
            List<int> lockedSollBelPos = new ();

            if ((VorbereiteterBeleg.ReferenzBelID ?? 0) > 0)
            {
                // Takes the first unprocessed actual document with the same reference whose key
                // differs from the current document's key.
                var zielBeleg = belnetor.Mde.MdeBelegeData.GetMdeBelegeKoepfeByReferenz(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, VorbereiteterBeleg.MdeBelegkennzeichen, VorbereiteterBeleg.ReferenzTyp, VorbereiteterBeleg.ReferenzBelID ?? 0).FirstOrDefault(b => !b.IstSollBeleg && !b.IstVerarbeitet && (b.MdeBelID != VorbereiteterBeleg.MdeBelID || b.SessionID != VorbereiteterBeleg.SessionID || b.MachineID != VorbereiteterBeleg.MachineID));
                if (zielBeleg != null) zielBelege.Add(zielBeleg);
            }
            else
            {
                var zielBelSollBelege = MdeBelegeData.GetMdeBelegeKoepfeBySollbeleg(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, VorbereiteterBeleg)
                                                     .Where(b => !b.IstSollBeleg && !b.IstVerarbeitet && (b.MdeBelID != VorbereiteterBeleg.MdeBelID || b.SessionID != VorbereiteterBeleg.SessionID || b.MachineID != VorbereiteterBeleg.MachineID))
                                                     .AsEnumerable();
                if (zielBelSollBelege.Any()) zielBelege.AddRange(zielBelSollBelege.ToList());
            }
            //Sollbelegpositionen in Zielbelegen, welche zum aktuell verarbeiteten Sollbeleg gehören, bekommen können dann keine weiteren Referenzen hinzugefügt werden.
            if ((MdeBelegart.SollbelegSperrModus ?? 0) == MdeSollbelegSperrModus.BelegMenge)
            {
                // Under the BelegMenge lock mode, the positions of the processed target document
                // are collected. Either found documents or locked positions let processing go on.
                lockedSollBelPos.AddRange(MdeBelegePositionenData.GetMdeBelegePositionenBearbeitetSollbeleg(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, VorbereiteterBeleg));
            }
            if (!zielBelege.Any() && !lockedSollBelPos.Any()) return;
            
            // Clears the print flag on the current document in memory only; it is not saved here.
            // It then sets the flag on each found target document that does not have it yet.
            VorbereiteterBeleg.ZielbelegDrucken = 0;
            foreach (var zielBeleg in zielBelege)
            {
                if ((zielBeleg.ZielbelegDrucken ?? 0) == 0)
                {
                    zielBeleg.ZielbelegDrucken = 1;
                    zielBeleg.StatusDatum = System.DateTime.Now;
                    zielBeleg.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
                    belnetor.Mde.MdeBelegeData.UpdateZielBelegDrucken(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), zielBeleg);
                }
            }
        }

        /// <summary>
        /// Applies only to sales (VK) or purchase (EK) references. It completes each reference that
        /// has a position id but is missing the document id, VorPosID, number or type, using the
        /// looked-up order position.
        /// </summary>
        internal void FillPositionen()
        {
            if (VorbereiteterBeleg.ReferenzTyp != "VK" && VorbereiteterBeleg.ReferenzTyp != "EK")
            {
                return;
            }


            Erfassungsart type = VorbereiteterBeleg.ReferenzTyp == "VK" ? Erfassungsart.AuftragVerkauf : Erfassungsart.AuftragEinkauf;
            var wm = new Renlarex.OfficeLine.Engine.WawiMethods(Mandant.MainDevice, Mandant.Id, Mandant.PropertyManager);

            foreach (var refe in VorbereiteterBeleg.Positionen.Where(b => b.PosType == MdePositionsType.Artikel && b.MengeBasis != 0))
            {
                foreach (var reference in refe.Referenzen.Where(b => b.ReferenzBelPosID != 0 && ((b.ReferenzBelID ?? 0) == 0 || (b.VorPosID ?? 0) == 0 || string.IsNullOrWhiteSpace(b.Referenznummer) || string.IsNullOrWhiteSpace(b.ReferenzTyp))))
                {
                    if (string.IsNullOrWhiteSpace(reference.ReferenzTyp))
                        reference.ReferenzTyp = VorbereiteterBeleg.ReferenzTyp;

                    var abfBelegPosition = AbfBelegHelper.GetAbfBelegPosition(Mandant, reference.ReferenzBelPosID, type);
                    // An unknown order position throws error 25020 and stops filling the remaining
                    // references.
                    if (abfBelegPosition == null || abfBelegPosition.BelId == 0)
                        throw new OfficeLineException(25020, string.Format("{0}-Belegposition ({1}) kann nicht gefunden werden.", reference.ReferenzTyp, reference.ReferenzBelPosID));

                    if ((reference.ReferenzBelID ?? 0) == 0) reference.ReferenzBelID = abfBelegPosition.BelId;

                    if ((reference.VorPosID ?? 0) == 0) reference.VorPosID = abfBelegPosition.VorPosId;

                    if (string.IsNullOrWhiteSpace(reference.Referenznummer))
                    {
                        var belegjahr = abfBelegPosition.Belegjahr;
                        var belegnummer = abfBelegPosition.Belegnummer;
                        // The formatted number comes from the looked-up position's year and
                        // number.
                        reference.Referenznummer = wm.FormatBelegnummer(ref belegjahr, ref belegnummer);
                    }
                }
            }
        }

        /// <summary>
        /// Empty here; derived classes override it to release their own resources.
        /// </summary>
        public virtual void Dispose()
        {
        }
    }
}
