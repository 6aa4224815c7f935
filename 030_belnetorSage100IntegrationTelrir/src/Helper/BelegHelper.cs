/*
 * Creates a new target Beleg from an existing source Beleg and saves Belege through the Beleg
 * engine. The public static TransformBeleg overloads fill in missing arguments with null and meet
 * in one overload that loads the source by ID, then in one that checks the target Belegart and
 * builds a BelegHelper holding the optional BelegHelperBehaviourConfiguration. That instance runs
 * the private transformation in order: a pre-check that may refuse the transfer, Beleg.Transform,
 * an account check, a VK or EK transfer step, and a final validation that sets the
 * DataServiceTransfer flags before a last Calculate. SaveBeleg goes through a fresh instance as
 * well, so configuration never outlives one call. The public entry points log exceptions through
 * TraceLog and rethrow them.
 */
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.ValidationEngine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Telrirel.Properties;
using Renlarex.OfficeLine.Wawi.Services;
using Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart;
using Renlarex.Licensing.OfficeLine;
using Renlarex.Licensing.OfficeLine.LicenseService;
using Renlarex.OfficeLine.Wawi.BelegBasic;

namespace belnetor.Sage100.Integration.Telrirel.Helper
{
    /// <summary>
    /// Instances only carry the behaviour configuration and the resource texts; every public entry
    /// point is static and creates its own instance, so two concurrent calls do not share
    /// configuration.
    /// </summary>
    public class BelegHelper
    {
        /// <summary>
        /// Every read uses null-conditional access and compares with true, so a null configuration,
        /// or a null BelegSaveConfiguration or BelegTransformConfiguration inside it, makes each
        /// switch count as off.
        /// </summary>
        private BelegHelperBehaviourConfiguration _belegHelperBehaviourConfiguration;
        /// <summary>
        /// The texts are read from the resources when the instance is created. The first two become
        /// error descriptions when a transfer is refused and are not formatted.
        /// </summary>
        private readonly string _strErrorSchlussReUebernahme = Resources.ErrorSchlussREUebernahme;
        private readonly string _strErrorSchlussReOffenUebernahme = Resources.ErrorSchlussREOffenUebernahme;
        /// <summary>
        /// Used as a format string whose first placeholder receives the BelIDFA value found in the
        /// PPS check of the EK branch.
        /// </summary>
        private readonly string _strWarningEkBelegUebernahmePps = Resources.WarningEKBelegUebernahmePPS;
        /// <summary>
        /// Used as a format string whose first placeholder receives the number of days by which the
        /// target date passes the source's VKGueltigkeitsdauer.
        /// </summary>
        private readonly string _strWarningAngebotsgültigkeitÜberschritten = Resources.WarningAngebotsgültigkeitÜberschritten;
        /// <summary>
        /// Both steuercode texts are passed to AppendWarning together with the count of changed
        /// positions and surcharges; the project variant is used only for VK Belege with a project
        /// that has a Schlussrechnung.
        /// </summary>
        private readonly string _strWarningSteuercodeZuschlagChanged = Resources.WarningSteuercodeZuschlagChanged;
        private readonly string _strWarningProjektSteuercodeZuschlagChanged = Resources.WarningProjektSteuercodeZuschlagChanged;

        /// <summary>
        /// Leaves the configuration null, so every switch counts as off until the property is set.
        /// </summary>
        public BelegHelper()
        {
        }

        /// <summary>
        /// A null argument is accepted and behaves like the parameterless constructor.
        /// </summary>
        public BelegHelper(BelegHelperBehaviourConfiguration belegHelperBehaviourConfiguration) : this()
        {
            _belegHelperBehaviourConfiguration = belegHelperBehaviourConfiguration;
        }

        /// <summary>
        /// Reads and writes the same field the private steps read at each use, so a value set here
        /// affects later calls on this instance.
        /// </summary>
        public BelegHelperBehaviourConfiguration BelegHelperBehaviourConfiguration
        {
            get => _belegHelperBehaviourConfiguration;
            set => _belegHelperBehaviourConfiguration = value;
        }

        /// <summary>
        /// Erstellung eines neuen Zielbelegs auf Basis eines bestehenden Quellbelegs, das der Transformationslogik 1:1 folgt.  
        /// Das erzeugte Beleg ist vollständig geladen und gut für das direkte Speichern in der Datenbank geeignet, welches empfohlen ist.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="erfassungsart"></param>
        /// <param name="quellbelegId"></param>
        /// <param name="zielbelegKennzeichen"></param>
        /// <param name="context"></param>
        /// <returns></returns>
        public static Renlarex.OfficeLine.Wawi.BelegEngine.Beleg TransformBeleg(
            Renlarex.OfficeLine.Engine.Mandant man,
            Erfassungsart erfassungsart,
            int quellbelegId,
            string zielbelegKennzeichen,
            ApplicationContext context)
        {
            // The null is cast to IEnumerable<int> because an overload with a
            // BelegHelperBehaviourConfiguration in the same place also exists; an uncast null
            // would be ambiguous between the two.
            return TransformBeleg(man, erfassungsart, quellbelegId, zielbelegKennzeichen, (IEnumerable<int>)null, context);
        }

        /// <summary>
        /// Erstellung eines neuen Zielbelegs auf Basis eines bestehenden Quellbelegs, das der Transformationslogik 1:1 folgt.  
        /// Das erzeugte Beleg ist vollständig geladen und gut für das direkte Speichern in der Datenbank geeignet, welches empfohlen ist.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="erfassungsart"></param>
        /// <param name="quellbelegId"></param>
        /// <param name="zielbelegKennzeichen"></param>
        /// <param name="belPosIdList">Liste der Belegpositionen-IDs, welche in den Zielbeleg übernommen werden sollen.
        /// Wenn die Liste null oder leer ist, werden alle Positionen in den Zielbeleg übernommen.</param>
        /// <param name="context"></param>
        /// <returns></returns>
        public static Renlarex.OfficeLine.Wawi.BelegEngine.Beleg TransformBeleg(
            Renlarex.OfficeLine.Engine.Mandant man,
            Erfassungsart erfassungsart,
            int quellbelegId,
            string zielbelegKennzeichen,
            IEnumerable<int> belPosIdList,
            ApplicationContext context)
        {
            // Inserts a null configuration; the position list is passed on unchanged, and null or
            // empty keeps all positions.
            return TransformBeleg(man, erfassungsart, quellbelegId, zielbelegKennzeichen, null, belPosIdList, context);
        }

        /// <summary>
        /// Erstellung eines neuen Zielbelegs auf Basis eines bestehenden Quellbelegs, das der Transformationslogik 1:1 folgt.  
        /// Das erzeugte Beleg ist vollständig geladen und gut für das direkte Speichern in der Datenbank geeignet, welches empfohlen ist.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="erfassungsart"></param>
        /// <param name="quellbelegId"></param>
        /// <param name="zielbelegKennzeichen"></param>
        /// <param name="belegHelperBehaviourConfiguration">beeinflusst das Verhalten des BelegHelper (optional)</param>
        /// <param name="context"></param>
        /// <returns></returns>
        public static Renlarex.OfficeLine.Wawi.BelegEngine.Beleg TransformBeleg(
            Renlarex.OfficeLine.Engine.Mandant man,
            Erfassungsart erfassungsart,
            int quellbelegId,
            string zielbelegKennzeichen,
            BelegHelperBehaviourConfiguration belegHelperBehaviourConfiguration,
            ApplicationContext context)
        {
            // Passes a null position list, so every position of the source is taken over.
            return TransformBeleg(man, erfassungsart, quellbelegId, zielbelegKennzeichen, belegHelperBehaviourConfiguration, null, context);
        }

        /// <summary>
        /// Erstellung eines neuen Zielbelegs auf Basis eines bestehenden Quellbelegs, das der Transformationslogik 1:1 folgt.  
        /// Das erzeugte Beleg ist vollständig geladen und gut für das direkte Speichern in der Datenbank geeignet, welches empfohlen ist.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="erfassungsart"></param>
        /// <param name="quellbelegId"></param>
        /// <param name="zielbelegKennzeichen"></param>
        /// <param name="belegHelperBehaviourConfiguration">beeinflusst das Verhalten des BelegHelper (optional)</param>
        /// <param name="belPosIdList">Liste der Belegpositionen-IDs, welche in den Zielbeleg übernommen werden sollen.
        /// Wenn die Liste null oder leer ist, werden alle Positionen in den Zielbeleg übernommen.</param>
        /// <param name="context"></param>
        /// <returns></returns>
        public static Renlarex.OfficeLine.Wawi.BelegEngine.Beleg TransformBeleg(
            Renlarex.OfficeLine.Engine.Mandant man,
            Erfassungsart erfassungsart,
            int quellbelegId,
            string zielbelegKennzeichen,
            BelegHelperBehaviourConfiguration belegHelperBehaviourConfiguration,
            IEnumerable<int> belPosIdList,
            ApplicationContext context)
        {
            // The default ErrorOutput value is only handed to the Beleg constructor; errors found
            // later end up in the Beleg's own Errors collection.
            var errors = default(ErrorOutput);
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg quellbeleg;
            try
            {
                // Beleg laden:
                quellbeleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, erfassungsart, errors, false);

                // Load reports failure with false instead of throwing, so the failure is turned
                // into an OfficeLineException that carries the requested ID.
                if (!quellbeleg.Load(quellbelegId))
                    throw new OfficeLineException(25020, string.Format("Beleg (ID='{0}') laden fehlgeschlagen.", quellbelegId));

                // Beleg transformieren:
                return TransformBeleg(man, quellbeleg, zielbelegKennzeichen, belegHelperBehaviourConfiguration, belPosIdList, context);
            }
            catch (Exception ex)
            {
                // Exceptions raised inside the nested overload are logged there too, so one
                // failure can show up twice in the trace; the bare throw keeps the original stack
                // trace.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Erstellung eines neuen Zielbeleg auf Basis eines bestehenden Quellbelegs, das der Transformationslogik 1:1 folgt.  
        /// Das erzeugte Beleg ist vollständig geladen und gut für das direkte Speichern in der Datenbank geeignet, welches empfohlen ist.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="quellbeleg"></param>
        /// <param name="zielbelegKennzeichen"></param>
        /// <param name="context"></param>
        /// <returns></returns>
        public static Renlarex.OfficeLine.Wawi.BelegEngine.Beleg TransformBeleg(
            Renlarex.OfficeLine.Engine.Mandant man,
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg quellbeleg,
            string zielbelegKennzeichen,
            ApplicationContext context)
        {
            // Null configuration and null list: default behaviour, all positions.
            return TransformBeleg(man, quellbeleg, zielbelegKennzeichen, null, null, context);
        }

        /// <summary>
        /// Erstellung eines neuen Zielbeleg auf Basis eines bestehenden Quellbelegs, das der Transformationslogik 1:1 folgt.  
        /// Das erzeugte Beleg ist vollständig geladen und gut für das direkte Speichern in der Datenbank geeignet, welches empfohlen ist.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="quellbeleg">kommt das Belegobjekt zum Einsatz, welches der Anwender bereits geladen hat und der Beleg nicht mehr per Handle nachgeladen werden muss</param>
        /// <param name="zielbelegKennzeichen"></param>
        /// <param name="belegHelperBehaviourConfiguration">beeinflusst das Verhalten des BelegHelper (optional)</param>
        /// <param name="context"></param>
        /// <returns></returns>
        public static Renlarex.OfficeLine.Wawi.BelegEngine.Beleg TransformBeleg(
            Renlarex.OfficeLine.Engine.Mandant man,
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg quellbeleg,
            string zielbelegKennzeichen,
            BelegHelperBehaviourConfiguration belegHelperBehaviourConfiguration,
            ApplicationContext context)
        {
            // Null position list, so all source positions reach the target.
            return TransformBeleg(man, quellbeleg, zielbelegKennzeichen, belegHelperBehaviourConfiguration, null, context);
        }


        /// <summary>
        /// Erstellung eines neuen Zielbeleg auf Basis eines bestehenden Quellbelegs, das der Transformationslogik 1:1 folgt.  
        /// Das erzeugte Beleg ist vollständig geladen und gut für das direkte Speichern in der Datenbank geeignet, welches empfohlen ist.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="quellbeleg">kommt das Belegobjekt zum Einsatz, welches der Anwender bereits geladen hat und der Beleg nicht mehr per Handle nachgeladen werden muss</param>
        /// <param name="zielbelegKennzeichen"></param>
        /// <param name="belegHelperBehaviourConfiguration">beeinflusst das Verhalten des BelegHelper (kann null sein)</param>
        /// <param name="context"></param>
        /// <param name="belPosIdList">Liste der Belegpositionen-IDs, welche in den Zielbeleg übernommen werden sollen.
        /// Wenn die Liste null oder leer ist, werden alle Positionen in den Zielbeleg übernommen.</param>
        /// <returns></returns>
        public static Renlarex.OfficeLine.Wawi.BelegEngine.Beleg TransformBeleg(
            Renlarex.OfficeLine.Engine.Mandant man,
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg quellbeleg,
            string zielbelegKennzeichen,
            BelegHelperBehaviourConfiguration belegHelperBehaviourConfiguration,
            IEnumerable<int> belPosIdList,
            ApplicationContext context)
        {
            try
            {
                // The target Belegart is looked up for the source's Erfassungsart before any work
                // is done, so an unknown identifier fails early with a clear message instead of
                // deep inside Transform.
                var belegartLoader = new Belegarten(man);
                var belegart = belegartLoader.Belegart(man, quellbeleg.Erfassungsart, zielbelegKennzeichen);
                if (belegart == null)
                    throw new OfficeLineException(25020, "Unbekannte Belegart '" + zielbelegKennzeichen + "'.");
                // The loader is only needed for this existence check; the found Belegart is not
                // passed on.
                belegartLoader = null;

                // A fresh helper per call scopes the configuration to this transformation.
                var helper = new BelegHelper(belegHelperBehaviourConfiguration);
                // The loaded source's Handle serves as source ID, today's date as application
                // date, and mitDataService is false, so the data-service branches of the private
                // method are skipped on this path.
                var zielbeleg = helper.TransformBeleg(man, quellbeleg,
                    quellbeleg.Handle, zielbelegKennzeichen, DateTime.Today,
                    false, belPosIdList, context);

                return zielbeleg;
            }
            catch(Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Daten sind aktiv 
        /// (Hinzufügen, Ändern und Löschen) in der Datenbank zu speichern
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="beleg">das zu speichernde Beleg/-Objekt</param>
        /// <returns></returns>
        public static bool SaveBeleg(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            // Without a configuration the document is not recalculated before saving and warnings
            // do not stop the save.
            return SaveBeleg(man, beleg, null);
        }

        /// <summary>
        /// Daten sind aktiv 
        /// (Hinzufügen, Ändern und Löschen) in der Datenbank zu speichern
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="beleg">das zu speichernde Beleg/-Objekt</param>
        /// <param name="belegHelperBehaviourConfiguration">beeinflusst das Verhalten des BelegHelper (kann null sein)</param>
        /// <returns></returns>
        public static bool SaveBeleg(Renlarex.OfficeLine.Engine.Mandant man,
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg,
            BelegHelperBehaviourConfiguration belegHelperBehaviourConfiguration)
        {
            try
            {
                // A fresh helper per call so the configuration applies only to this save.
                var helper = new BelegHelper(belegHelperBehaviourConfiguration);

                // Exceptions are logged here before they are rethrown; SaveBelegIntern itself does
                // not log.
                return helper.SaveBelegIntern(man, beleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #region Private Methods

        /// <summary>
        /// Daten sind aktiv 
        /// (Hinzufügen, Ändern und Löschen) in der Datenbank zu speichern
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="beleg">das zu speichernde Beleg/-Objekt</param>
        /// <returns></returns>
        private bool SaveBelegIntern(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            try
            {
                // Only an explicit true triggers the full recalculation; a missing configuration
                // skips it.
                if (_belegHelperBehaviourConfiguration?.BelegSaveConfiguration?.RecalcBeforeSave == true)
                    beleg.Calculate(true);
                
                // A failed validation returns false before anything is written; the findings stay
                // on the Beleg.
                if (!beleg.Validate())
                    return false;

                // AbbruchBeiWarnung is passed to Save; false from Save ends the method with false,
                // and the stock job and handover below are then skipped.
                if (!beleg.Save(_belegHelperBehaviourConfiguration?.BelegSaveConfiguration?.AbbruchBeiWarnung == true))
                    return false;

                // The stock job is saved only after the document save succeeded, and only when the
                // Beleg has one.
                if (beleg.LagerJob != null)
                    beleg.LagerJob.SaveJobBenutzerFix(man);

                // The PelriroUebergabe runs with the Belegdatum only when the all-users property
                // SchnittstelleRechnungswesenRechnungsuebergabe is above zero.
                if (man.PropertyManager.PropertiesAllUsers.SchnittstelleRechnungswesenRechnungsuebergabe > 0)
                    beleg.PelriroUebergabe(beleg.Belegdatum);
                    
            }
            catch
            {
                // Rethrows unchanged, so the static SaveBeleg can log the original exception.
                throw;
            }
            // True only when validation and save both succeeded and no exception occurred.
            return true;
        }

        /// <summary>
        /// Runs the whole transformation for one source: it checks whether the transfer is allowed
        /// and throws if not, creates the target with Beleg.Transform, checks the target account,
        /// runs the VK or EK transfer step, and sets the DataServiceTransfer flags from a final
        /// validation. Failures after the pre-check do not throw; they leave the target with
        /// IstBearbeitbar false and entries in its Errors, so callers must check these before
        /// saving. belegHandle is used for the SQL lookups and for Transform, belegOriginal for
        /// every property check.
        /// </summary>
        private Renlarex.OfficeLine.Wawi.BelegEngine.Beleg TransformBeleg(
            Renlarex.OfficeLine.Engine.Mandant mandant,
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg belegOriginal,
            int belegHandle, string belegKennzeichen,
            DateTime applicationDate, bool mitDataService,
            IEnumerable<int> belPosIdList,
            ApplicationContext context)
        {
            try
            {
                #region Code von Beleg.ApiTransform

                #region CheckTransform

                // Holds the PPS warning text from the EK branch; when not empty it is added to the
                // target as a warning after Transform.
                string strZubehoeraktion = string.Empty;
                // Set by the pre-check; true makes the method throw before any target is created.
                bool bHatFehler = false;
                bool ZielIstVorverkaufsbeleg = false;
                // Receives the account the account check depends on; when it stays empty,
                // AfterSetKonto is not called.
                string vkInteressentenKonto = string.Empty;
                // True when the target EK Belegart has GGBestellt, GGGeliefert or GGRetour set to
                // -1; only then are linked PPS rows searched.
                bool bPpsRelevanteBelegart = false;

                // Validation object for the Kommissionierung check; its Errors are copied to the
                // source when the pre-check fails.
                var ebVk = new Renlarex.OfficeLine.Wawi.ValidationEngine.Belegerfassung();

                #region vorgangsHandle, vkInteressent aus Belegtabelle bilden

                // Stays 0 when the source row is not found, in which case ProjektClosedSchlussRE
                // finds no project number and returns false.
                var vorgangsHandle = 0;
                // Decides further down whether the target account is looked up in
                // ELBELORKontokorrent or taken from A0Konto.
                var IstVKInteressent = false;

                {
                    // The handle and client id are concatenated into the query. VK documents also
                    // read the prospect flag, which later decides whether the target account comes
                    // from ELBELORKontokorrent.
                    var strSQLCmd =
                        belegOriginal.Erfassungsart != Erfassungsart.VK ?
                        "SELECT VorID FROM KHKEKBelege WITH(ReadUncommitted) " +
                        "WHERE BelID = " + belegHandle.ToString() + " " +
                        "AND Mandant = " + mandant.Id.ToString() :
                        "SELECT VorID, Interessent FROM KHKVKBelege WITH(ReadUncommitted) " +
                        "WHERE BelID = " + belegHandle.ToString() + " " +
                        "AND Mandant = " + mandant.Id.ToString();

                    // Only the first row is read; BelID and Mandant identify at most one source
                    // row.
                    using (var dr = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCmd).ExecuteReader())
                    {
                        if (dr.Read())
                        {
                            vorgangsHandle = dr.GetInt32("VorID");

                            if (belegOriginal.Erfassungsart == Erfassungsart.VK)
                            {
                                // Read only for VK, because the EK query selects no Interessent
                                // column.
                                IstVKInteressent = dr.GetDBBoolean("Interessent");
                            }
                        }
                    }
                }

                #endregion

                // Holds at most one description; each refusal below overwrites it, and it is added
                // to the source's Errors only when not empty.
                var errorMessages = new ApplicationStateInfoItem();

                // VK sources go through the Schlussrechnung checks; other sources get the PPS
                // check only when the ERPAnbindung license option is available.
                if (belegOriginal.Erfassungsart == Erfassungsart.VK)
                {
                    // Prüfung: Quellbeleg Schlussrechnung

                    if (_belegHelperBehaviourConfiguration?.BelegTransformConfiguration?.IgnoreCheckZielbelegartFuerKommissionierung != true)
                    {
                        // The check is skipped only when
                        // IgnoreCheckZielbelegartFuerKommissionierung is explicitly true; skipping
                        // leaves bHatFehler false so the project checks still run.
                        bHatFehler = !ebVk.VorgangCheckZielbelegartFuerKommissionierung(mandant, belegOriginal, belegKennzeichen);
                    }

                    if (!bHatFehler)
                    {
                        // True when the project of the source's process has StatusRechnung 1 in
                        // ELBELORProjekte.
                        var blnClosedSchlussRE = ProjektClosedSchlussRE(mandant, vorgangsHandle);
                        // Loaded only so the storno exception below can read the target's
                        // GleichgewichtsStatistik.
                        var belegartZiel = new Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten(mandant).Belegart(mandant, belegOriginal.Erfassungsart, belegKennzeichen);

                        // With a closed project the transfer is refused, except for a source with
                        // VKProjekt 3 going to a target with GleichgewichtsStatistik of -4 or
                        // less, which is allowed only from the newest such source. Example: the
                        // project's VKProjekt-3 Belege have BelID 115 and 120; a source with
                        // Handle 120 passes, a source with Handle 115 is refused.
                        if (blnClosedSchlussRE)
                        {
                            // Ausnahme: Es ist der letzte Schlussrechnungsbeleg 
                            // und dry wird ein Storno der Schlussrechnung erzeugt:

                            if (belegOriginal.Belegart.VKProjekt == 3 && belegartZiel.GleichgewichtsStatistik <= -4)
                            {
                                // Lists the BelIDs of all VKProjekt-3 Belege of the same project
                                // number in descending order, so the first row read is the highest
                                // BelID.
                                var strSQLSchlussrechnung =
                                      "SELECT KHKVKBelege.BelID " +
                                      "FROM KHKVKBelege WITH(ReadUncommitted) " +
                                      "INNER JOIN KHKVKBelegeVorgaenge WITH(ReadUncommitted)  " +
                                      "ON KHKVKBelege.BelID = KHKVKBelegeVorgaenge.BelID " +
                                      "AND KHKVKBelege.Mandant = KHKVKBelegeVorgaenge.Mandant " +
                                      "INNER JOIN KHKVKVorgaenge WITH(ReadUncommitted) " +
                                      "ON KHKVKBelegeVorgaenge.VorID = KHKVKVorgaenge.VorID  " +
                                      "AND KHKVKBelegeVorgaenge.Mandant = KHKVKVorgaenge.Mandant " +
                                      "INNER JOIN KHKVKBelegarten WITH(ReadUncommitted)  " +
                                      "ON KHKVKBelege.Belegkennzeichen = KHKVKBelegarten.Kennzeichen " +
                                      "WHERE KHKVKBelegarten.Projekt = 3 " +
                                      " AND KHKVKVorgaenge.Projektnummer = " + belegOriginal.VKProjektnummer.ToSqlString() +
                                      " AND KHKVKBelege.Mandant = " + mandant.Id.ToString() +
                                      " ORDER BY KHKVKBelege.BelID DESC ";

                                // Stays 0 when the query returns no row, and 0 lets the transfer
                                // pass.
                                var intBelegID = 0;

                                using (var dr = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLSchlussrechnung).ExecuteReader())
                                {
                                    if (dr.Read())
                                        intBelegID = dr.GetInt32("BelID");
                                }

                                // The refusal applies only when a newer or other VKProjekt-3 Beleg
                                // than the source exists.
                                if (intBelegID > 0 && intBelegID != belegOriginal.Handle)
                                {
                                    errorMessages.Description = _strErrorSchlussReUebernahme;
                                    bHatFehler = true;
                                }
                            }
                            else
                            {
                                // Any other transfer out of a closed project is refused with the
                                // same text.
                                errorMessages.Description = _strErrorSchlussReUebernahme;
                                bHatFehler = true;
                            }
                        }
                        else if (belegOriginal.Belegart.VKProjekt == 3)
                        {
                            // The project is still open but the source has VKProjekt 3; this is
                            // refused with a different text.
                            errorMessages.Description = _strErrorSchlussReOffenUebernahme;
                            bHatFehler = true;
                        }
                    }

                }
                else if (LicenseInfo.OptionAvailable(LicenseOptionsWawi.ERPAnbindung))
                {
                    // Parameterized lookup; a row comes back only when the target EK Belegart
                    // counts in at least one of the three GG statistics with -1.
                    const string strSqlCommand = "SELECT Kennzeichen FROM KHKEKBelegarten WHERE Kennzeichen = @Kennzeichen " +
                                                 " AND (GGBestellt = -1 OR GGGeliefert = -1 OR GGRetour = -1) ";

                    var cmd = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSqlCommand);
                    cmd.AppendInParameter("Kennzeichen", typeof(string), belegKennzeichen);
                    using (var dr = cmd.ExecuteReader())
                    {
                        if (dr.Read())
                            bPpsRelevanteBelegart = true;
                    }

                    if (bPpsRelevanteBelegart)
                    {
                        // Searches ELBELORPpsFfBestellmengen rows tied to the source's positions
                        // (through VorPosID) whose KHKPPSFABelege entry has IstBeendet -1.
                        const string strSQLCommand = "SELECT FF.VorPosID, FF.BelIDFA, FF.VorID, KHKPPSFABelege.IstBeendet " +
                                                     "FROM ELBELORPpsFfBestellmengen AS FF " +
                                                     "INNER JOIN KHKPPSFABelege " +
                                                     " ON FF.BelIDFA = KHKPPSFABelege.BelID AND FF.Mandant = KHKPPSFABelege.Mandant " +
                                                     "WHERE " +
                                                     "FF.VorPosID IN (SELECT VorPosID " +
                                                     "FROM KHKEKBelegePositionen " +
                                                     "WHERE BelID = @BelID AND Mandant = @MandantID) " +
                                                     " AND FF.Mandant = @MandantID " +
                                                     "AND KHKPPSFABelege.IstBeendet = -1";

                        var cmd2 = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCommand);
                        cmd2.AppendInParameter("BelID", typeof(int), belegHandle);
                        cmd2.AppendInParameter("MandantID", typeof(short), mandant.Id);

                        // Stays 0 when no row matches, and then no warning text is built.
                        var PPSFABelID = 0;
                        int VorID;
                        using (var dr = cmd2.ExecuteReader())
                        {
                            // Only the first matching row is used; its BelIDFA goes into the
                            // warning.
                            if (dr.Read())
                            {
                                PPSFABelID = dr.GetInt32("BelIDFA");
                                VorID = dr.GetInt32("VorID");
                            }
                        }

                        // This never refuses the transfer; it only prepares a warning that is
                        // added to the target after Transform.
                        if (PPSFABelID > 0)
                        {
                            strZubehoeraktion = string.Format(_strWarningEkBelegUebernahmePps, PPSFABelID);
                        }
                    }
                }

                // entgültige Freigaben speichern

                if (bHatFehler)
                {
                    // The source's Errors are replaced by the check results, so the caller's
                    // source object changes as a side effect before the exception is thrown.
                    belegOriginal.Errors.Clear();
                    // The ebVk errors come first, followed by the single description collected
                    // above.
                    if (ebVk.Errors.Any())
                        ebVk.Errors.CopyTo(belegOriginal.Errors);

                    if (!string.IsNullOrEmpty(errorMessages.Description))
                        belegOriginal.Errors.Add(errorMessages);

                    // On this path mitDataService is false from the public entry points, so these
                    // flags are set only by other callers of the private method.
                    if (mitDataService)
                    {
                        belegOriginal.DataServiceTransfer.IstBearbeitbar = false;
                    }

                    // For a VKProjekt-3 source, transfer, delete, PelriroLoeschbar and Infodruck
                    // actions are also turned off in data service mode.
                    if (belegOriginal.Belegart.VKProjekt == 3)
                    {
                        // Icons in der Belegübersicht nicht  visible.                       
                        if (mitDataService)
                        {
                            belegOriginal.DataServiceTransfer.IstBelegUebernahmeMoeglich = false;
                            belegOriginal.DataServiceTransfer.IstBelegLoeschenMoeglich = false;
                            belegOriginal.DataServiceTransfer.IstPelriroLoeschbar = false;
                            belegOriginal.DataServiceTransfer.IstBelegInfodruckMoeglich = false;
                        }
                    }
                    // The exception message ends with GetDescriptionSummary of the source's
                    // Errors, so callers see every collected reason in one text.
                    throw new OfficeLineException(25020, "Belegübernahme fehlgeschlagen. " + belegOriginal.Errors.GetDescriptionSummary());
                }

                #endregion

                // Stays false for EK; for VK it is true only when VorgangsbearbeitungKopfFusstexte
                // is 0, and together with a Vorverkauf target it makes the target's texts refresh
                // further down.
                var transformBelegFlag = false;

                if (belegOriginal.Erfassungsart == Erfassungsart.VK)
                {
                    // Substring(1, 2) needs an identifier of at least three characters; an
                    // identifier whose second and third characters read VP in any case is a
                    // Vorverkauf target without the Belegarten lookup.
                    if (belegKennzeichen.Substring(1, 2).ToUpper().Equals("VP"))
                        ZielIstVorverkaufsbeleg = true;
                    else if (Belegarten.IstVorverkaufsbeleg(belegKennzeichen, belegOriginal.Erfassungsart))
                        ZielIstVorverkaufsbeleg = true;

                    transformBelegFlag = mandant.PropertyManager.PropertiesAllUsers.VorgangsbearbeitungKopfFusstexte == 0;
                }

                // Derives the year from the application date: the date is mapped to a period with
                // Date2Periode, the period to a year with PeriodenWert.ToJahr, and the result is
                // cast to short.
                var applicationYear = (short)PeriodenWert.ToJahr((int)mandant.PeriodenManager.Perioden.Date2Periode(applicationDate));
                Renlarex.OfficeLine.Wawi.BelegEngine.Beleg zielbeleg = null;
                // In data service mode the target is created with its third constructor argument
                // true and with SetHandles and SetPreisData off; otherwise only with false.
                if (mitDataService)
                {
                    zielbeleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(mandant, belegOriginal.Erfassungsart, true)
                    {
                        SetHandles = false,
                        SetPreisData = false
                    };
                }
                else
                {
                    zielbeleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(mandant, belegOriginal.Erfassungsart, false);
                }

                // Creates the target's content from the source handle; the project, account and
                // position steps below all work on what this call sets up.
                zielbeleg.Transform(belegHandle, belegKennzeichen, applicationDate, applicationYear, ZielIstVorverkaufsbeleg, true);

                if (mitDataService)
                {
                    // Data service targets show the Belegart's Bezeichnung and are marked as
                    // coming from a transformation.
                    zielbeleg.DataServiceTransfer.KennzeichenAnzeige = zielbeleg.Belegart.Bezeichnung;
                    zielbeleg.DataServiceTransfer.BelegartwechselMode = 1;
                    zielbeleg.BelegHerkunft = Belegherkunft.Transformation;
                }
                else
                {
                    // Without data service the target is marked as a normal Erfassung whatever
                    // Transform set.
                    if (zielbeleg.BelegHerkunft != Belegherkunft.Erfassung)
                        zielbeleg.BelegHerkunft = Belegherkunft.Erfassung;
                }

                // The current user of the Mandant becomes the Bearbeiter of the target.
                zielbeleg.Bearbeiter = mandant.Benutzer.Name;

                // Warning number 0 with the prepared PPS text; it does not block the transfer.
                if (!string.IsNullOrEmpty(strZubehoeraktion))
                    zielbeleg.Errors.AppendWarning(0, strZubehoeraktion);

                if (belegOriginal.Erfassungsart == Erfassungsart.VK)
                {
                    // Lieferinfo is taken from Mandant property 40026 only when the target counts
                    // as berechnet with a computed statistic, not as geliefert, and has VKProjekt
                    // other than 1 and 2.
                    if (zielbeleg.Belegart.GleichgewichtsStatistik > 0 && zielbeleg.Belegart.GleichgewichtsStatistikBerechnet && !zielbeleg.Belegart.GleichgewichtsStatistikGeliefert && zielbeleg.Belegart.VKProjekt != 1 && zielbeleg.Belegart.VKProjekt != 2)	// StatusGeliefert und Projekt
                        zielbeleg.Lieferinfo = ConversionHelper.ToInt16(mandant.PropertyManager.GetValue(40026, true));

                    // For an Interessent source the account checked next is the first debtor
                    // account (KtoArt D, ordered by Kto) of the address whose number is A0Konto
                    // converted to int; if none exists the account stays empty.
                    if (IstVKInteressent)
                    {
                        // The address number comes from ConversionHelper.ToInt32 of A0Konto, so a
                        // non-numeric account becomes whatever that conversion returns.
                        var strSQLCmd = "SELECT Kto " +
                                        "FROM ELBELORKontokorrent WITH(ReadUncommitted) " +
                                        " WHERE Adresse = " + ConversionHelper.ToInt32(zielbeleg.A0Konto).ToString() + " AND KtoArt = 'D' " +
                                        "AND Mandant = " + mandant.Id.ToString() + " ORDER BY Kto";

                        using (var dr = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCmd).ExecuteReader())
                        {
                            if (dr.Read())
                                vkInteressentenKonto = dr.GetString("Kto");
                        }
                    }
                    else
                        vkInteressentenKonto = zielbeleg.A0Konto;
                }
                else
                    vkInteressentenKonto = zielbeleg.A0Konto;

                // A0Konto
                ValidateBeleg validate = new ValidateBeleg();
                // Starts true, so an empty account skips the check and the transfer continues.
                bool blnValidateAfterSetKonto = true;

                // Only a non-empty account triggers AfterSetKonto; the check itself is run on the
                // target, not on this string.
                if (!string.IsNullOrEmpty(vkInteressentenKonto))
                {
                    // When AfterSetKonto returns false, nothing is recorded and the transfer still
                    // continues.
                    if (validate.AfterSetKonto(mandant, zielbeleg, context.IsLegacyClient))
                    {
                        if (validate.HatValidierungsfehler)
                        {
                            // NumberOfErrors 0 means only warnings or notes, which are copied as
                            // they are; real errors are merged through the service helper.
                            if (validate.Errors.NumberOfErrors == 0)
                            {
                                validate.Errors.CopyTo(zielbeleg.Errors);
                            }
                            else
                            {
                                zielbeleg.Errors = BelegServicesHelper.AddErrorsToBelegErrorscollection(zielbeleg, validate.Errors);
                            }
                            // Cleared so that the later merge of validate.Errors at the end of the
                            // method adds nothing from this stage twice.
                            validate.Errors.Clear();
                        }

                        // Only HatFehler stops the transfer; validation findings alone do not.
                        if (validate.HatFehler)
                            blnValidateAfterSetKonto = false;
                    }
                }

                // The transfer step runs only after a passed or skipped account check; when it
                // returns false the target is later marked not editable and the final validation
                // is skipped.
                if (blnValidateAfterSetKonto)
                {
                    // Übernahmeverarbeitung ausführen

                    if (Beleguebernahme(mandant, ref zielbeleg, belegOriginal, ZielIstVorverkaufsbeleg, belPosIdList))
                    {
                        // Reset to true so the final validation below runs for a successful
                        // transfer.
                        blnValidateAfterSetKonto = true;

                        if (ZielIstVorverkaufsbeleg && transformBelegFlag)
                            zielbeleg.RefreshTexte(0, zielbeleg.A0AnsprechpartnerHandle);

                        // Stornorechnung innerhalb Schlussrechnung Schlussrechnungsstorno (Variantendruck)
                        if (zielbeleg.VKIstStornoSchlussrechnung)
                            zielbeleg.SetVariantendruck();

                        // ChangeWkz is false, so a floating exchange rate is read only for a
                        // target whose Handle is still 0.
                        InitWaehrung(mandant, zielbeleg, false);
                        // Skipped for Vorverkauf targets because the VK transfer step removes
                        // their process handle and project.
                        if (!ZielIstVorverkaufsbeleg)
                            zielbeleg.ReadVorgaengeMitProjektData(true);

                        // Anpassung des Lieferatums 
                        // siehe auch VIADMP-25255 und VIADMP-25311

                        LieferterminUpdate(zielbeleg, belegOriginal);

                        // Valutadatum bei einer Zahlungsbedingung mit einer Rate 
                        // am Zielbeleg auf Belegdatum setzen, wenn dieses weiter in der Zukunft liegt:
                        // siehe VIADMP-27433
                        InitValutaDate(zielbeleg);

                        // Sekundärdaten

                        if (mitDataService)
                        {
                            // fehlende Daten ergänzene
                            zielbeleg.PrepareForDataService();

                            // Mussfelder bei Clienteinstellungen-Tabellen
                            zielbeleg.DataServiceTransfer.IstBearbeitbar = true;
                            // Data service targets may not be saved with open warnings until the
                            // user decides.
                            zielbeleg.DataServiceTransfer.TrotzWarnungenSpeichern = false;
                            // Marks the target in its Bag with -1 under the key SetDirtyTrue.
                            zielbeleg.Bag.ShortValues["SetDirtyTrue"] = -1;

                        }

                        #region GARRITIX-Verarbeitung

                        // Without data service no GARRITIX list runs here.
                        if (mitDataService)
                        {
                            // Customising hooks (GARRITIX) only run in data service mode. Errors they
                            // report are merged into the target.
                            var garritixContext = new GarritixContextBelegProxyAfterTransform(zielbeleg, belegHandle, belegOriginal);
                            // Non-VK targets use the EK post-transform list, VK targets the VK
                            // list.
                            var listId = zielbeleg.Erfassungsart != Erfassungsart.VK ?
                                Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.BelegProxy_PostTransformEK :
                                Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.BelegProxy_PostTransformVK;

                            // Errors are merged only when ExecuteGARRITIX2 returns true; the cast
                            // expects the proxy context to be a GarritixContextEngine2.
                            if (mandant.ExecuteGARRITIX2(listId, garritixContext))
                                zielbeleg.Errors = BelegServicesHelper.AddErrorsToBelegErrorscollection(zielbeleg, ((GarritixContextEngine2)garritixContext).Errors);
                        }
                        else
                        {
                            // GARRITIX wird im Standalone-Mode nicht im Business-Object ausgeführt.
                        }

                        #endregion


                    }
                    else
                    {
                        // A failed transfer step skips the final validation and ends in the
                        // non-editable branch below.
                        blnValidateAfterSetKonto = false;
                    }
                }

                if (blnValidateAfterSetKonto)
                {
                    // The final check runs on the complete target with the GARRITIX rule; context
                    // is passed by ref, so the check may replace it.
                    var validateBeleg = new Renlarex.OfficeLine.Wawi.ValidationEngine.Belegerfassung(false, ValidationRule.GARRITIX);
                    // True means the flags below come from the check; false leaves the target not
                    // editable with Infodruck taken from the check.
                    if (validateBeleg.BelegAfterLoad(mandant, zielbeleg, ref context)) // VorAC1R3
                    {
                        // Findings are merged into the target, not copied, so earlier entries
                        // stay.
                        if (validateBeleg.HatValidierungsfehler)
                            zielbeleg.Errors = BelegServicesHelper.AddErrorsToBelegErrorscollection(zielbeleg, validateBeleg.Errors);

                        // VKIstBearbeitbar VORAC1R3
                        zielbeleg.DataServiceTransfer.IstBearbeitbar = validateBeleg.IsEditable;

                        // The allowed actions of the target are copied one to one from the final
                        // check.
                        zielbeleg.DataServiceTransfer.IstParkenMoeglich = validateBeleg.IstParkenMoeglich;
                        zielbeleg.DataServiceTransfer.IstBelegInfodruckMoeglich = validateBeleg.IstInfodruckMoeglich;
                        zielbeleg.DataServiceTransfer.IstBelegUebernahmeMoeglich = validateBeleg.IstBelegUebernehmeMoeglich;
                        zielbeleg.DataServiceTransfer.IstBelegLoeschenMoeglich = validateBeleg.IstBelegLoeschenMoeglich;
                        zielbeleg.DataServiceTransfer.IstBelegRabatteBearbeitenMoeglich = validateBeleg.IstBelegRabatteBearbeitenMoeglich;
                        // Computed here from Mandant and target, not read as a stored flag.
                        zielbeleg.DataServiceTransfer.HatAZV = validateBeleg.IstAZVVerfuegbar(mandant, zielbeleg);    // VKHatAZV

                        // Only VK targets get HatZession; for EK it keeps the value it already
                        // had.
                        if (zielbeleg.Erfassungsart == Erfassungsart.VK)
                            zielbeleg.DataServiceTransfer.HatZession = validateBeleg.IstZessionVerfuegbar(mandant, zielbeleg);   // VKHatZession
                    }
                    else
                    {
                        // A failed final check turns off editing, AZV and Zession but keeps the
                        // Infodruck result of the check.
                        zielbeleg.DataServiceTransfer.IstBearbeitbar = false;
                        zielbeleg.DataServiceTransfer.IstBelegInfodruckMoeglich = validateBeleg.IstInfodruckMoeglich;
                        zielbeleg.DataServiceTransfer.HatAZV = false;
                        zielbeleg.DataServiceTransfer.HatZession = false;
                    }

                    // validate.Errors was cleared after the account check, so this adds only what
                    // remained there.
                    if (validate.HatValidierungsfehler)
                        zielbeleg.Errors = BelegServicesHelper.AddErrorsToBelegErrorscollection(zielbeleg, validate.Errors);

                    // Any entry in Errors.Errors makes the target not editable, even if the final
                    // check passed.
                    if (zielbeleg.Errors.Errors.Count() > 0)
                        zielbeleg.DataServiceTransfer.IstBearbeitbar = false;
                }
                else
                    zielbeleg.DataServiceTransfer.IstBearbeitbar = false;

                // A non-editable target loses park, transfer, delete and discount actions;
                // Infodruck is left as set.
                if (!zielbeleg.DataServiceTransfer.IstBearbeitbar)
                {
                    zielbeleg.DataServiceTransfer.IstParkenMoeglich = false;
                    zielbeleg.DataServiceTransfer.IstBelegUebernahmeMoeglich = false;
                    zielbeleg.DataServiceTransfer.IstBelegLoeschenMoeglich = false;
                    zielbeleg.DataServiceTransfer.IstBelegRabatteBearbeitenMoeglich = false;
                }

                // The target is recalculated on every path that reaches this point, including
                // non-editable ones.
                zielbeleg.Calculate(true);

                #endregion

                // The target is returned even when the transfer failed after the pre-check;
                // IstBearbeitbar and Errors tell the caller whether it should be saved.
                return zielbeleg;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Chooses by the target's Erfassungsart; both branches get the same arguments and return
        /// true only when positions were taken over.
        /// </summary>
        private bool Beleguebernahme(Renlarex.OfficeLine.Engine.Mandant mandant, ref Renlarex.OfficeLine.Wawi.BelegEngine.Beleg zielbeleg,
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg quellbeleg, bool zielIstVorverkaufsBeleg, 
            IEnumerable<int> belPosIdList)
        {
            if (zielbeleg.Erfassungsart == Erfassungsart.VK)
                return BeleguebernahmeVk(mandant, ref zielbeleg, quellbeleg, zielIstVorverkaufsBeleg, belPosIdList);
            else
                return BeleguebernahmeEk(mandant, ref zielbeleg, quellbeleg, zielIstVorverkaufsBeleg, belPosIdList);
        }

        /// <summary>
        /// Links the EK target to the source's process, copies payment terms, positions, surcharges
        /// and Staffelrabatte, and checks tax changes. Returns false and marks the target not
        /// editable when it has no A0Konto.
        /// </summary>
        private bool BeleguebernahmeEk(Renlarex.OfficeLine.Engine.Mandant mandant, ref Renlarex.OfficeLine.Wawi.BelegEngine.Beleg zielbeleg,
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg quellbeleg, bool zielIstVorverkaufsBeleg, 
            IEnumerable<int> belPosIdList)
        {
            try
            {
                var reCalcWarn = string.Empty;
                var reCalcErr = string.Empty;

                // The main process wins over the source's own process, and its matchcode is
                // copied; otherwise the matchcode of the source's process is looked up.
                if (quellbeleg.VorgangsHandle > 0)
                {
                    if (quellbeleg.Hauptvorgang.Handle > 0)
                    {
                        zielbeleg.SetVorgangsHandleWithCheck(quellbeleg.Hauptvorgang.Handle, false);
                        zielbeleg.HauptvorgangsMatchcode = quellbeleg.HauptvorgangsMatchcode;
                    }
                    else
                    {
                        zielbeleg.SetVorgangsHandleWithCheck(quellbeleg.VorgangsHandle, false);
                        zielbeleg.HauptvorgangsMatchcode =
                            Renlarex.OfficeLine.Wawi.Tools.VorgangHelper.GetEKVorgangsMatchcode(mandant, quellbeleg.VorgangsHandle);
                    }

                    // Counts the target as one more Beleg in the process; a source with 3 gives a
                    // target with 4.
                    zielbeleg.AnzahlBelegeVorgang = (quellbeleg.AnzahlBelegeVorgang + 1);
                }

                // Targets with GleichgewichtsStatistik of -8 or less may not be dated before the
                // source: a target dated on the 3rd from a source of the 10th gets the 10th.
                if (zielbeleg.Belegart.GleichgewichtsStatistik <= -8 && DateTime.Compare(zielbeleg.Belegdatum, quellbeleg.Belegdatum) < 0)
                    zielbeleg.Belegdatum = quellbeleg.Belegdatum; // VorAC1R3

                // EK targets always reference the source; VK targets do so only under the project
                // rules in BeleguebernahmeVk.
                zielbeleg.HandleReferenzbeleg = quellbeleg.Handle; // orgnglBelID
                // The payment terms are replaced by a fresh collection and refilled from the
                // source's handle, so terms set by Transform are discarded.
                zielbeleg.ZKDs = new BelegZkdCollection();

                int skontoZieltag = 0;
                int mindestZahlungsziel = 0;
                var zkds = zielbeleg.ZKDs;
                // skontoZieltag 0 makes the flag argument false and the minimum payment target 0;
                // the collection goes through a local because a property cannot be passed by ref.
                Renlarex.OfficeLine.Wawi.BelegEngine.BelegManager.FillZkdCollection(mandant, zielbeleg.Erfassungsart, quellbeleg.Handle, skontoZieltag != 0, mindestZahlungsziel, ref zkds);
                zielbeleg.ZKDs = zkds;

                // Without A0Konto no positions are added and the method returns false.
                if (!string.IsNullOrEmpty(zielbeleg.A0Konto)) // VorAC1R3, vorher A1Konto
                {
                    zielbeleg.HatFolgebeleg = false;
                    // All source positions are added first and filtered afterwards, so the filter
                    // works on the target's HandleReferenz values.
                    zielbeleg.AddBelegPositionen(quellbeleg.Handle, true);
                    // ggf. nur eine Übernahme von ausgewählten Belegpositionen (partielle Mehrfachübernahme)
                    if (belPosIdList != null)
                    {
                        // A null or empty list keeps every position.
                        var belPosIds = belPosIdList.ToList();
                        if (belPosIds.ToList().Any())
                            RemoveAnderePositionen(zielbeleg, belPosIds);
                    }

                    zielbeleg.SetLagerplatzzuordnung(zielIstVorverkaufsBeleg);

                    // Runs after positions are added and replaces the target's surcharges and
                    // Staffelrabatte with copies from the source.
                    BeleguebernahmeZuschlagStaffelRabattVKEK(ref zielbeleg, quellbeleg);

                    // The flag must be set before MWStAenderung, which returns at once when
                    // HatSteuerAenderung is false.
                    if (zielbeleg.RefreshMehrwertsteuer(true) > 0)
                    {
                        zielbeleg.DataServiceTransfer.HatSteuerAenderung = true;
                        MWStAenderung(ref zielbeleg);
                    }
                    else
                        zielbeleg.DataServiceTransfer.HatSteuerAenderung = false;

                    // The warning and error texts returned by ref are not used; only the boolean
                    // result is stored.
                    zielbeleg.DataServiceTransfer.HatRCPosUeberUnterschreitung = zielbeleg.GetRCPosUeberUnterschreitung(false, ref reCalcWarn, ref reCalcErr);

                    return true;
                }

                // Reached only when A0Konto is empty.
                zielbeleg.DataServiceTransfer.IstBearbeitbar = false; // VKIstBearbeitbar

                return false;
            }
            catch 
            {
                throw;
            }
        }

        /// <summary>
        /// Links the VK target to the source's process and project, turns an Interessent into a
        /// customer, sets the reference Beleg, and then either copies full positions, storno
        /// positions or only text positions, depending on the project and storno rules. Returns
        /// true only when the position step ran; every refused check marks the target not editable.
        /// </summary>
        private bool BeleguebernahmeVk(Renlarex.OfficeLine.Engine.Mandant mandant, ref Renlarex.OfficeLine.Wawi.BelegEngine.Beleg zielbeleg,
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg quellbeleg, bool zielIstVorverkaufsBeleg, 
            IEnumerable<int> belPosIdList)
        {
            try
            {
                // Stays false unless the position step below completes.
                var returnValue = false;
                var reCalcWarn = string.Empty;
                var reCalcErr = string.Empty;

                if (quellbeleg.VorgangsHandle > 0)
                {
                    if (quellbeleg.Hauptvorgang.Handle > 0)
                    {
                        zielbeleg.SetVorgangsHandleWithCheck(quellbeleg.Hauptvorgang.Handle, false);
                        zielbeleg.HauptvorgangsMatchcode = quellbeleg.HauptvorgangsMatchcode;
                    }
                    else
                    {
                        zielbeleg.SetVorgangsHandleWithCheck(quellbeleg.VorgangsHandle, false);
                        zielbeleg.HauptvorgangsMatchcode =
                            Renlarex.OfficeLine.Wawi.Tools.VorgangHelper.GetVKVorgangsMatchcode(mandant, quellbeleg.VorgangsHandle);
                    }

                    zielbeleg.AnzahlBelegeVorgang = (quellbeleg.AnzahlBelegeVorgang + 1);
                    
                    // && binds before ||, so the count is read when the target has a
                    // GleichgewichtsStatistik and VKProjekt 0, or when it has VKProjekt 3.
                    if (zielbeleg.Erfassungsart == Erfassungsart.VK && (zielbeleg.Belegart.GleichgewichtsStatistik != 0 && zielbeleg.Belegart.VKProjekt == 0 || zielbeleg.Belegart.VKProjekt == 3))
                        zielbeleg.VKAnzahlBelegeVorgangGG =
                            Renlarex.OfficeLine.Wawi.BelegBasic.BelegVorgang.VKAnzahlBelegeVorgangGG(mandant, quellbeleg.VorgangsHandle);
                    
                    // The project number is copied to the target and to its main process so both
                    // carry the same value.
                    zielbeleg.DataServiceTransfer.VKProjektnummerErfassung = quellbeleg.DataServiceTransfer.VKProjektnummerErfassung;

                    zielbeleg.Hauptvorgang.VKProjektnummer = zielbeleg.DataServiceTransfer.VKProjektnummerErfassung;
                    zielbeleg.VKHatProjektMitSchlussRE = quellbeleg.VKHatProjektMitSchlussRE;

                    // The project counter grows only for a source with a project number, 3 giving
                    // 4.
                    if (!string.IsNullOrEmpty(quellbeleg.DataServiceTransfer.VKProjektnummerErfassung))
                        zielbeleg.AnzahlBelegeProjekt = (quellbeleg.AnzahlBelegeProjekt + 1);

                    // Absolute discounts of the process are recomputed only when the project has
                    // no Schlussrechnung.
                    if (!zielbeleg.VKHatProjektMitSchlussRE)
                        AktualisiereAbsolutrabattVorgang(mandant, ref zielbeleg, Erfassungsart.VK, quellbeleg.VorgangsHandle);
                }

                // Ändern ist zur Vermeidung von Fehlermeldungen
                var haveToAddStornoPositions = zielbeleg.Belegart.GleichgewichtsStatistik <= -4;

                // Ändern = abweichendes Belegdatum gg. Vorgang (Projekt)
                if (haveToAddStornoPositions && DateTime.Compare(zielbeleg.Belegdatum, quellbeleg.Belegdatum) < 0)
                    zielbeleg.Belegdatum = quellbeleg.Belegdatum;    // VorAC1R3

                // Project properties are set only when the source has a process and a project
                // number; both operands of & are evaluated.
                if (quellbeleg.VorgangsHandle > 0 & !string.IsNullOrEmpty(quellbeleg.DataServiceTransfer.VKProjektnummerErfassung))
                    zielbeleg.SetProjektEigenschaften(quellbeleg.DataServiceTransfer.VKProjektnummerErfassung);

                // A source whose identifier has P as second character is treated as Vorverkauf;
                // Substring(1, 1) needs at least two characters.
                if (quellbeleg.Belegart.Kennzeichen.Substring(1, 1).ToUpperInvariant() == "P")
                {
                    zielbeleg.VKBelegHandleVorverkaufsbeleg = quellbeleg.Handle;

                    // Only a valid validity date that the target date passes raises the warning; a
                    // target of the 20th against a validity of the 15th reports 5 days.
                    if (DateTimeHelper.IsValidDate(quellbeleg.VKGueltigkeitsdauer) && DateTime.Compare(zielbeleg.Belegdatum, quellbeleg.VKGueltigkeitsdauer) > 0)
                    {
                        zielbeleg.Errors.AppendWarning(1, string.Format(_strWarningAngebotsgültigkeitÜberschritten,
                            (Math.Round(zielbeleg.Belegdatum.Subtract(quellbeleg.VKGueltigkeitsdauer)
                            .TotalDays))));
                    }
                }

                // An Interessent source is switched to the first debtor account of its address;
                // the abweichendes Rechnungskonto is set only when one is found and
                // VKKundenAdressenSuchen is 0.
                if (quellbeleg.VKIstInteressent)
                {
                    var strSQL = string.Empty;
                    var intA0Konto = quellbeleg.VKA0AdressNummer;
                    var strKonto = string.Empty;


                    // Sets A0Konto, Kontogruppe and clears VKIstInteressent on the target, or adds
                    // an error and returns empty when the address has no debtor account.
                    var strNewKonto = Interessent2Kunde(mandant, zielbeleg, intA0Konto);

                    if (!string.IsNullOrEmpty(strNewKonto) && zielbeleg.DataServiceTransfer.VKKundenAdressenSuchen == 0)
                    {
                        zielbeleg.SetAbweichendesRechnungsKonto(strNewKonto, false);
                    }
                }
                else
                {
                    // Non-Interessent targets restart their Angebotsstatus, take the EK price
                    // setting only with process and project, and are marked as no Interessent.
                    zielbeleg.VKAngebotsstatus = Angebotsstatus.Unbearbeitet;
                    zielbeleg.VKProjektEKPreisfindung = quellbeleg.VorgangsHandle > 0 && !string.IsNullOrEmpty(quellbeleg.DataServiceTransfer.VKProjektnummerErfassung)
                        ? quellbeleg.VKProjektEKPreisfindung
                        : default(ProjektEKPreisSetting);
                    zielbeleg.VKIstInteressent = false;
                }

                // VKProjekt above 0 counts as Proformarechnung on either side.
                bool QuelleIstProformarechnung = quellbeleg.Belegart.VKProjekt > 0;
                bool ZielIstProformarechnung = zielbeleg.Belegart.VKProjekt > 0;

                // The reference is reset first and restored only when the target has VKProjekt 0
                // and the source has VKProjekt 0 or a storno is made; a VKProjekt-1 source into a
                // normal invoice keeps 0.
                zielbeleg.HandleReferenzbeleg = 0;

                if (!ZielIstProformarechnung && (!QuelleIstProformarechnung || haveToAddStornoPositions))
                {
                    zielbeleg.HandleReferenzbeleg = quellbeleg.Handle;
                }

                // Runs after the reference, project and Interessent data are in place.
                zielbeleg.ErmittleProjektAndStornoFlags();

                // Payment terms are rebuilt from the source as in the EK branch, then the SEPA
                // mandate is refreshed against them.
                zielbeleg.ZKDs = new BelegZkdCollection();

                int skontoZieltag = 0;
                int mindestZahlungsziel = 0;
                var zkds = zielbeleg.ZKDs;
                Renlarex.OfficeLine.Wawi.BelegEngine.BelegManager.FillZkdCollection(mandant, zielbeleg.Erfassungsart, quellbeleg.Handle, skontoZieltag != 0, mindestZahlungsziel, ref zkds);
                zielbeleg.ZKDs = zkds;
                zielbeleg.RefreshSepaMandat(true, true);

                // Without A0Konto the target gets no positions and is not editable.
                if (!string.IsNullOrEmpty(zielbeleg.A0Konto))
                {
                    // Gates the full position copy; each refused check below sets it false.
                    var blnLocalPruefung = true;

                    #region Check Beleguebernahme

                    // Separate from the final validation in the calling method; it checks only the
                    // source-to-target combination.
                    var validateBeleg = new Renlarex.OfficeLine.Wawi.ValidationEngine.ValidateBeleg(false, ValidationRule.GARRITIX);

                    if (validateBeleg.CheckBeleguebernahme(mandant, quellbeleg, zielbeleg))
                    {
                        // VORAC1R3

                        #region Branchenspezifische Validierungsfehler bei Kommissionierung ignorieren

                        if (validateBeleg.HatValidierungsfehler &&
                            quellbeleg.GetKommissionierung && // VorAC1R3, vorher zielbeleg.Belegart.GleichgewichtsStatistikKommissionGeliefert
                            validateBeleg.Errors.Any(e => e.Description.Contains("Kommissionierung")))
                        {

                            // Only with IgnoreCheckZielbelegartFuerKommissionierung set is the
                            // first warning mentioning Kommissionierung removed; if no real errors
                            // remain, the validation flag is cleared.
                            if (_belegHelperBehaviourConfiguration?.BelegTransformConfiguration?.IgnoreCheckZielbelegartFuerKommissionierung == true)
                            {
                                // Branchenspezifische Warnung (Severity = 1) finden und entfernen:

                                var errorItem = validateBeleg.Errors.FirstOrDefault(e =>
                                    e.Severity == ApplicationStateSeverity.Warning && e.Description.Contains("Kommissionierung"));

                                if (errorItem != null)
                                    validateBeleg.Errors.Remove(errorItem);

                                if (validateBeleg.Errors.NumberOfErrors == 0)
                                {
                                    if (validateBeleg.HatValidierungsfehler)
                                        validateBeleg.HatValidierungsfehler = false;
                                }
                            }
                        }

                        #endregion Branchenspezifische Validierungsfehler

                        // NumberOfErrors 0 means only warnings remain: they are copied and the
                        // flag reset so the transfer goes on; real errors are merged and block it.
                        if (validateBeleg.HatValidierungsfehler)
                        {
                            // Collectioninhalt sicher kopieren:

                            if (validateBeleg.Errors.NumberOfErrors == 0)
                            {
                                validateBeleg.Errors.CopyTo(zielbeleg.Errors);
                                // VorAC1R3 Fehler sind warnings -> validate.HatValidierungsfehler zurücksetzen
                                if (validateBeleg.HatValidierungsfehler)
                                    validateBeleg.HatValidierungsfehler = false;
                            }
                            else
                            {
                                zielbeleg.Errors = BelegServicesHelper.AddErrorsToBelegErrorscollection(zielbeleg, validateBeleg.Errors);
                                blnLocalPruefung = false; 
                                zielbeleg.DataServiceTransfer.IstBearbeitbar = false;
                            }

                            // Cleared so the check below copies nothing twice.
                            validateBeleg.Errors.Clear();
                        }
                    }
                    else
                    {
                        // A failed CheckBeleguebernahme leaves its errors in validateBeleg; the
                        // block below copies them.
                        blnLocalPruefung = false;
                        zielbeleg.DataServiceTransfer.IstBearbeitbar = false;
                    }

                    #endregion Check Beleguebernahme

                    // Still flagged here only when CheckBeleguebernahme failed or errors remained,
                    // and then the transfer is blocked.
                    if (validateBeleg.HatValidierungsfehler)
                    {
                        blnLocalPruefung = false;
                        if (validateBeleg.Errors.Count > 0)
                            validateBeleg.Errors.CopyTo(zielbeleg.Errors);
                    }

                    // Only a passed check reaches the position step; otherwise returnValue stays
                    // false and no tax refresh runs.
                    if (blnLocalPruefung)
                    {
                        #region Beleguebernahme

                        // Parsed as (no storno and source VKProjekt above 0) or target VKProjekt
                        // above 0; such transfers take only text positions.
                        if (!haveToAddStornoPositions && quellbeleg.Belegart.VKProjekt > 0 || zielbeleg.Belegart.VKProjekt > 0)
                            blnLocalPruefung = false;


                        // VORAC1R3 es wird nur die Schlussrechung gefordert ohne die Lieferung und umgekehrt VIADMP-20237

                        if (blnLocalPruefung && zielbeleg.VKHatProjektMitSchlussRE)
                        {
                            // With a Schlussrechnung project, a source with
                            // GleichgewichtsStatistik 0 may go only to targets counting as
                            // bestellt with positive effect, and a source with a nonzero statistic
                            // never to such targets.
                            if (quellbeleg.Belegart.GleichgewichtsStatistik == 0 && !(zielbeleg.Belegart.GleichgewichtsStatistikBestellt && zielbeleg.Belegart.GleichgewichtsStatistikBestelltWirkung > 0))
                                blnLocalPruefung = false;
                            else if (quellbeleg.Belegart.GleichgewichtsStatistik != 0 && (zielbeleg.Belegart.GleichgewichtsStatistikBestellt && zielbeleg.Belegart.GleichgewichtsStatistikBestelltWirkung > 0))
                                blnLocalPruefung = false;

                        }

                        if (blnLocalPruefung)
                        {
                            // The target starts without follow-up Beleg marking.
                            zielbeleg.HatFolgebeleg = false;

                            // Targets with GleichgewichtsStatistik of -4 or less receive storno
                            // positions instead of the normal copy.
                            if (haveToAddStornoPositions)
                                zielbeleg.AddStornobelegPositionen(quellbeleg.Handle, true);
                            else
                                zielbeleg.AddBelegPositionen(quellbeleg.Handle, true);

                            // ggf. nur eine Übernahme von ausgewählten Belegpositionen (partielle Mehrfachübernahme)
                            if (belPosIdList != null)
                            {
                                // The same partial filter as in the EK branch; a null or empty
                                // list keeps all positions.
                                var belPosIds = belPosIdList.ToList();
                                if (belPosIds.ToList().Any())
                                    RemoveAnderePositionen(zielbeleg, belPosIds);
                            }

                            // Stückliste quantities are reset only when the source has
                            // Kommissionierung and the target counts as geliefert with negative
                            // effect.
                            if (quellbeleg.GetKommissionierung && zielbeleg.Belegart.GleichgewichtsStatistikGeliefert && zielbeleg.Belegart.GleichgewichtsStatistikGeliefertWirkung < 0)
                                ChangeMengeStuecklistenKommissionierung(zielbeleg);         // VKChangeMengeStuecklistenKommissionierung

                            zielbeleg.SetLagerplatzzuordnung(zielIstVorverkaufsBeleg);

                            // Vorverkauf targets lose Kommissionierungsfreigabe, process, project
                            // and the process references of article and Dienstleistung positions.
                            if (zielIstVorverkaufsBeleg)
                            {
                                zielbeleg.VKHatKommissionierungsfreigabe = false;
                                // Vorgangs-Handle + Projektnummer löschen
                                zielbeleg.SetVorgangsHandleWithCheck(0, false);
                                zielbeleg.SetProjekt(string.Empty);

                                // Vorgangspositionsreferenz auf Vorgangsposition löschen
                                foreach (Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition pos in zielbeleg.Positionen)
                                {
                                    if (pos.Positionstyp == Positionstyp.Artikel || pos.Positionstyp == Positionstyp.Dienstleistung)
                                        pos.VorgangspositionsReferenzen = new BelegVorgangspositionsReferenzCollection();
                                }

                            }

                            // Accessory texts are refreshed before surcharges and Staffelrabatte
                            // are copied.
                            ChangeZubehoerText(zielbeleg.Positionen, zielbeleg, mandant);

                            BeleguebernahmeZuschlagStaffelRabattVKEK(ref zielbeleg, quellbeleg);

                        }
                        else
                        {
                            // Only text positions are added when full positions are refused.
                            zielbeleg.AddBelegTextPositionen(quellbeleg.Handle, true);

                            // The Belegart project data is switched when a VKProjekt 1 or 2 source
                            // goes to another kind without storno, or when a target becomes
                            // VKProjekt 1 or 2 from another kind.
                            if (quellbeleg.Belegart.VKProjekt == 1 && zielbeleg.Belegart.VKProjekt != 1 && !haveToAddStornoPositions || quellbeleg.Belegart.VKProjekt == 2 &&
                                zielbeleg.Belegart.VKProjekt != 2 && !haveToAddStornoPositions || quellbeleg.Belegart.VKProjekt != 1 && zielbeleg.Belegart.VKProjekt == 1 ||
                                quellbeleg.Belegart.VKProjekt != 2 && zielbeleg.Belegart.VKProjekt == 2)
                            {
                                zielbeleg.VKChangeBelegartProjekt(zielbeleg.Belegart);
                            }

                            // Walks backwards so removing a text position does not shift the
                            // positions still to be checked.
                            for (int index1 = zielbeleg.Positionen.Count - 1; index1 >= 0; index1--)
                            {
                                if (zielbeleg.Positionen[index1].VKZubehoerKennung == ZubehoerKennung.Textposition)
                                    zielbeleg.Positionen.Remove(index1);
                            }

                        }

                        // TransformFromAnzahlungsrechnung runs for Schlussrechnung projects only
                        // when the target is neither VKProjekt 3 nor a storno of a Schlussrechnung
                        // or Anzahlungsrechnung.
                        if (zielbeleg.VKHatProjektMitSchlussRE &&
                            zielbeleg.Belegart.VKProjekt != 3 && !zielbeleg.VKIstStornoSchlussrechnung 
                            && !zielbeleg.VKIstStornoAnzahlungsrechnung)
                        {
                            zielbeleg.TransformFromAnzahlungsrechnung();
                        }

                        #endregion

                        // The flag is set before MWStAenderung, which returns at once when
                        // HatSteuerAenderung is false.
                        if (zielbeleg.RefreshMehrwertsteuer(true) > 0)
                        {
                            zielbeleg.DataServiceTransfer.HatSteuerAenderung = true;
                            MWStAenderung(ref zielbeleg);
                        }
                        else
                            zielbeleg.DataServiceTransfer.HatSteuerAenderung = false;

                        zielbeleg.DataServiceTransfer.HatRCPosUeberUnterschreitung = zielbeleg.GetRCPosUeberUnterschreitung(false, ref reCalcWarn, ref reCalcErr);
                        // Set after both the full and the text-only position path.
                        returnValue = true;
                    }
                }
                else
                {
                    zielbeleg.DataServiceTransfer.IstBearbeitbar = false;
                    returnValue = false;
                }
                // False also when the check refused the transfer; those paths already set
                // IstBearbeitbar false.
                return returnValue;
            }
            catch 
            {
                throw;
            }
        }

        /// <summary>Setzt die Haupt- und Einzelrabatteaus dem Vorgang zurück, wenn diese
        ///  als ABsolutrabatt zum Vorgang gebucht worden sind</summary>
        // _____________________________________________________________
        private void AktualisiereAbsolutrabattVorgang(Renlarex.OfficeLine.Engine.Mandant mandant,
                                                        ref Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg,
                                                        Erfassungsart erfassungsart,
                                                        int vorID)
        {
            // Picks a code from the target Belegart: 6 when it counts geliefert and berechnet with
            // effect 1, 2 for geliefert only, 4 for berechnet only, each only when bestellt is
            // off. Example: geliefert with effect 1, berechnet off, bestellt off gives 2.
            var gg = (beleg.Belegart.GleichgewichtsStatistikGeliefert && beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung == 1
                            && beleg.Belegart.GleichgewichtsStatistikBerechnet && beleg.Belegart.GleichgewichtsStatistikBerechnetWirkung == 1
                            && !beleg.Belegart.GleichgewichtsStatistikBestellt) ? 6    // Bestell- und Lieferschein
                     : (beleg.Belegart.GleichgewichtsStatistikGeliefert && beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung == 1
                            && !beleg.Belegart.GleichgewichtsStatistikBestellt) ? 2    // nur Lieferschein
                     : (beleg.Belegart.GleichgewichtsStatistikBerechnet && beleg.Belegart.GleichgewichtsStatistikBerechnetWirkung == 1
                            && !beleg.Belegart.GleichgewichtsStatistikBestellt) ? 4    // nur Rechnung
                            : 0;

            // Other Belegarten keep their discounts unchanged.
            if (gg == 0)
                return;

            decimal cRabatt1 = decimal.Zero;
            decimal cRabatt2 = decimal.Zero;
            decimal cRabatt3 = decimal.Zero;
            bool bExist1 = false;
            bool bExist2 = false;
            bool bExist3 = false;

            // Returns up to three summed absolute discounts of the process and whether each slot
            // has one.
            ErmittleAbsolutrabattVorgang(mandant, erfassungsart, vorID, gg, ref cRabatt1, ref cRabatt2,
                            ref cRabatt3, ref bExist1, ref bExist2, ref bExist3);

            // A slot found in the process has its percent and amount reset; it gets the summed
            // amount only when that sum is nonzero. Example: order Belege with 50 and 30 in slot 1
            // give 80, unless a Beleg already counting as delivered or invoiced holds one, which
            // leaves 0.
            if (bExist1)
            {
                beleg.Rabatt1 = decimal.Zero;
                beleg.Rabattbetrag1 = decimal.Zero;
                beleg.HatAbsolutrabatt1 = false;

                if (decimal.Compare(cRabatt1, decimal.Zero) != 0)
                {
                    beleg.Rabattbetrag1 = cRabatt1;
                    beleg.HatAbsolutrabatt1 = true;
                }
            }
            // Slot 2 follows the same rule as slot 1.
            if (bExist2)
            {
                beleg.Rabatt2 = decimal.Zero;
                beleg.Rabattbetrag2 = decimal.Zero;
                beleg.HatAbsolutrabatt2 = false;

                if (decimal.Compare(cRabatt2, decimal.Zero) != 0)
                {
                    beleg.Rabattbetrag2 = cRabatt2;
                    beleg.HatAbsolutrabatt2 = true;
                }
            }
            // Slot 3 follows the same rule as slot 1.
            if (bExist3)
            {
                beleg.Rabatt3 = decimal.Zero;
                beleg.Rabattbetrag3 = decimal.Zero;
                beleg.HatAbsolutrabatt3 = false;

                if (decimal.Compare(cRabatt3, decimal.Zero) != 0)
                {
                    beleg.Rabattbetrag3 = cRabatt3;
                    beleg.HatAbsolutrabatt3 = true;
                }
            }
        }

        /// <summary>Absolutrabatte aus einem Beleg ermitteln; wenn das GG des Belegs
        /// mit dem entspricht, das der parameter nGG darstellt</summary>
        // _____________________________________________________________
        private void ErmittleAbsolutrabattVorgang(Renlarex.OfficeLine.Engine.Mandant mandant, Erfassungsart erfassungsart,
                                                    int vorID,
                                                    int nGG,
                                                    ref decimal cRabatt1,
                                                    ref decimal cRabatt2,
                                                    ref decimal cRabatt3,
                                                    ref bool bExist1,
                                                    ref bool bExist2,
                                                    ref bool bExist3)
        {
            string strSQLWhereBEL;
            string strSQLWhereBELEXIST;


            // The first filter selects order Belege of the process that do not yet count for the
            // code's statistic; the second selects Belege that already count as delivered or
            // invoiced with effect 1.
            switch (nGG)
            {
                case 2:     // VADMP-18893
                    strSQLWhereBEL = " AND BELArt.GGBestellt = -1 AND BELArt.GGBestelltWirkung = 1 AND BELArt.GGGeliefert = 0 ";
                    strSQLWhereBELEXIST = " AND BELArt.GGGeliefert = -1 AND BELArt.GGGeliefertWirkung = 1 AND BELArt.GGBestellt = 0 ";
                    break;

                case 4:
                    strSQLWhereBEL = " AND BELArt.GGBestellt = -1 AND BELArt.GGBestelltWirkung = 1 AND BELArt.GGBerechnet = 0 ";
                    strSQLWhereBELEXIST = " AND BELArt.GGBerechnet = -1 AND BELArt.GGBerechnetWirkung = 1 AND BELArt.GGBestellt = 0 ";
                    break;

                case 6:
                    strSQLWhereBEL = " AND BELArt.GGBestellt = -1 AND BELArt.GGBestelltWirkung = 1 AND BELArt.GGGeliefert = 0 AND BELArt.GGBerechnet = 0 ";
                    strSQLWhereBELEXIST = " AND ((BELArt.GGGeliefert = -1 AND BELArt.GGGeliefertWirkung = 1) OR (BELArt.GGBerechnet = -1 AND BELArt.GGBerechnetWirkung = 1)) AND BELArt.GGBestellt = 0 ";
                    break;
                // Other codes return at once and leave the ref outputs unchanged.
                default:
                    return;
            }

            // Table names come from BelegeTable for the given Erfassungsart; all Belege linked to
            // the process are joined with their Belegart.
            var strSQL = " FROM " + BelegeTable.get_Belege(erfassungsart, false) + " AS BEL " +
                            "INNER JOIN " + BelegeTable.get_BelegeVorgaenge(erfassungsart) + " AS BELVorg " +
                            " ON BEL.BelID = BELVorg.BelID AND BEL.Mandant = BELVorg.Mandant " +
                            "INNER JOIN " + BelegeTable.get_Belegarten(erfassungsart) + " AS BELArt " +
                            " ON BEL.Belegkennzeichen = BELArt.Kennzeichen " +
                            "WHERE BELVorg.VorID = " + vorID;

            // strSQL1 supplies the sums over order Belege, strSQL4 the existence test over already
            // counted Belege.
            var strSQL1 = strSQL + strSQLWhereBEL + " AND BEL.Mandant = " + mandant.Id;

            var strSQL4 = "SELECT BEL.BelID " + strSQL + strSQLWhereBELEXIST + " AND BEL.Mandant = " + mandant.Id;

            cRabatt1 = 0; // === cRabattWert1 = 0

            // Sums slot 1 over order Belege whose discount is marked absolute with -1 and is
            // nonzero.
            string strSQLCommand = "SELECT SUM(BEL.Rabattbetrag1) AS BetragRabatt " + strSQL1 +
                                   " AND BEL.RabattAbsolut1 = -1 AND BEL.Rabattbetrag1 <> 0";

            using (var dr = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCommand).ExecuteReader())
            {
                if (dr.Read())
                    cRabatt1 = dr.GetDecimal("BetragRabatt");
            }
  
            // A nonzero sum marks the slot as found; the sum is then cut to 0 when any counted
            // Beleg already carries such a discount, so it is not granted twice.
            if (decimal.Compare(cRabatt1, decimal.Zero) != 0)
            {
                bExist1 = true;
                strSQLCommand = strSQL4 + " AND BEL.RabattAbsolut1 = -1 AND BEL.Rabattbetrag1 <> 0";

                using (var dr = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCommand).ExecuteReader())
                {
                    if (dr.Read())
                        cRabatt1 = 0;   // === cRabattWert1 = 0
                }
            }

            // Slot 2 repeats the slot 1 steps with its own columns.
            cRabatt2 = 0; //=== cRabattWert2 = 0

            strSQLCommand = "SELECT SUM(BEL.Rabattbetrag2) AS BetragRabatt " + strSQL1 +
                            " AND BEL.RabattAbsolut2 = -1 AND BEL.Rabattbetrag2 <> 0";


            using (var dr = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCommand).ExecuteReader())
            {
                if (dr.Read())
                    cRabatt2 = dr.GetDecimal("BetragRabatt");
            }

            if (decimal.Compare(cRabatt2, decimal.Zero) != 0)
            {
                bExist2 = true;
                strSQLCommand = strSQL4 + " AND BEL.RabattAbsolut2 = -1 AND BEL.Rabattbetrag2 <> 0";

                using (var dr = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCommand).ExecuteReader())
                {
                    if (dr.Read())
                        cRabatt2 = 0;   // cRabattWert2 = 0
                }
            }

            // Slot 3 repeats the slot 1 steps with its own columns.
            cRabatt3 = 0; //  cRabattWert3 = 0

            strSQLCommand = "SELECT SUM(BEL.Rabattbetrag3) AS BetragRabatt " + strSQL1 +
                            " AND BEL.RabattAbsolut3 = -1 AND BEL.Rabattbetrag3 <> 0";

            using (var dr = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCommand).ExecuteReader())
            {
                if (dr.Read())
                    cRabatt3 = dr.GetDecimal("BetragRabatt");
            }            

            // A zero sum leaves bExist3 untouched and skips the existence test.
            if (decimal.Compare(cRabatt3, decimal.Zero) == 0)
                return;

            bExist3 = true;
            strSQLCommand = strSQL4 + " AND BEL.RabattAbsolut3 = -1 AND BEL.Rabattbetrag3 <> 0";
            
            using (var dr = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCommand).ExecuteReader())
            {
                if (dr.Read())
                    cRabatt3 = 0;   // cRabattWert3 = 0;
            }
        }

        /// <summary>
        /// Replaces the target's surcharges and Staffelrabatte with copies of the source's entries,
        /// handles included.
        /// </summary>
        private void BeleguebernahmeZuschlagStaffelRabattVKEK(ref Renlarex.OfficeLine.Wawi.BelegEngine.Beleg zielbeleg, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg quellbeleg)
        {
            zielbeleg.Zuschlaege = new BelegZuschlagCollection();

            if (quellbeleg.Zuschlaege != null)
            {
                foreach (Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlag qZuschlag in quellbeleg.Zuschlaege)
                {
                    // SteuercodeOld receives the source Steuercode, so a later
                    // RefreshMehrwertsteuer change shows up as a difference that MWStAenderung
                    // counts.
                    var newZuschlag = new Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlag(zielbeleg)
                    {
                        Handle = qZuschlag.Handle,
                        Zuschlagsart = qZuschlag.Zuschlagsart,
                        VorgangspositionsHandle = qZuschlag.VorgangspositionsHandle,
                        Kontocode = qZuschlag.Kontocode,
                        Sachkonto = qZuschlag.Sachkonto,
                        Steuerklasse = qZuschlag.Steuerklasse,
                        SteuerPeriode = qZuschlag.SteuerPeriode,
                        Besteuerungsart = qZuschlag.Besteuerungsart,
                        ReverseCharge = qZuschlag.ReverseCharge,
                        SteuercodeKennzeichen = qZuschlag.SteuercodeKennzeichen,
                        Steuercode = qZuschlag.Steuercode,
                        SteuercodeOld = qZuschlag.Steuercode,
                        Sortierung = qZuschlag.Sortierung,
                        Zuschlagsbetrag = qZuschlag.Zuschlagsbetrag,
                        ZuschlagsbetragIntern = qZuschlag.ZuschlagsbetragIntern,
                        IstSkontierfaehig = qZuschlag.IstSkontierfaehig
                    };

                    // The Schlussrechnung statistic fields are copied only for VK targets that are
                    // a Schlussrechnung in Erfassung.
                    if (zielbeleg.Erfassungsart == Erfassungsart.VK && zielbeleg.VKIstSchlussrechnungInErfassung)
                    {
                        newZuschlag.VKGleichgewichtsstatistikBerechnet = qZuschlag.VKGleichgewichtsstatistikBerechnet;
                        newZuschlag.VKIstSchlussrechnungGleichgewichtsstatistikErfuellt = qZuschlag.VKIstSchlussrechnungGleichgewichtsstatistikErfuellt;
                    }

                    zielbeleg.Zuschlaege.Add(newZuschlag);
                }
            }

            // The collection is reset before the early return, so a blocked target ends with no
            // Staffelrabatte rather than the ones Transform set.
            zielbeleg.Staffelrabatte = new BelegStaffelrabattCollection();

            // Bei einem Projekt mit Schlussrechnung werden Staffelrabatte nur in die Schlussrechnung oder eine Stornoschlussrechnung übertragen (VADMP-18167)
            if (zielbeleg.VKHatProjektMitSchlussRE && zielbeleg.Belegart.VKProjekt != 3 && !zielbeleg.VKIstStornoSchlussrechnung)
                return;

            // A null source collection leaves the target's collection empty.
            if (quellbeleg.Staffelrabatte != null)
            {
                foreach (Renlarex.OfficeLine.Wawi.BelegEngine.BelegStaffelrabatt qStaffel in quellbeleg.Staffelrabatte)
                {
                    zielbeleg.Staffelrabatte.Add(new Renlarex.OfficeLine.Wawi.BelegEngine.BelegStaffelrabatt(zielbeleg)
                    {
                        Handle = qStaffel.Handle,
                        Rabattart = qStaffel.Rabattart,
                        Rabattbasis = qStaffel.Rabattbasis,
                        RabattProzent = qStaffel.RabattProzent,
                        Rabattwert = qStaffel.Rabattwert,
                        StaffelWert = qStaffel.StaffelWert,
                        Sortierung = qStaffel.Sortierung
                    });
                }
            }
        }


        /// <summary>
        ///  Änderung der Mengen für Stückliste à Lager  (Kommissionierung (KO))
        /// </summary>
        /// <param name="beleg"></param>
        // _____________________________________________________________
        public void ChangeMengeStuecklistenKommissionierung(Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            // Only article positions with Stuecklistentyp StRzGeliefert or StRzDynGeliefert are
            // changed.
            foreach (Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition pos in beleg.Positionen)
            {
                if (pos.Positionstyp == Positionstyp.Artikel && (pos.Stuecklistentyp == Stuecklistentyp.StRzGeliefert || pos.Stuecklistentyp == Stuecklistentyp.StRzDynGeliefert))
                {
                    // The base quantity becomes the delivered statistic, with values of 0 or below
                    // giving 0: 5 stays 5, -2 becomes 0.
                    pos.MengeBasis = pos.GleichgewichtsstatistikGeliefert <= 0 ? 0 : pos.GleichgewichtsstatistikGeliefert;
                    pos.RefreshMenge(true, 0);

                    // Process references are updated only when the position has a single one,
                    // because one quantity cannot be split over several.
                    if (!pos.HatMehrereVorgangspositionsReferenzen)
                    {
                        if (pos.VorgangspositionsReferenzen != null)
                        {
                            foreach (BelegVorgangspositionsReferenz vref in pos.VorgangspositionsReferenzen)
                            {
                                vref.MengeBasis = pos.MengeBasis;
                                vref.Menge = pos.Menge;
                            }
                        }
                    }
                    // Recalculates the position after the quantity change.
                    pos.Calculate();
                }
            }
        }

        // ________________________________________________________
        private void MWStAenderung(ref Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            // Returns at once unless the caller set HatSteuerAenderung first.
            if (!beleg.DataServiceTransfer.HatSteuerAenderung)  // vorBeleg.MehrwertsteuerAenderung WKZMehrwertsteuerAenderung
                return;

            // Counts positions and surcharges whose Steuercode differs from SteuercodeOld, leaving
            // out entries with SteuercodeKennzeichen 1; the sum is cast to short.
            var iNumberOfChanges = (short)(beleg.Positionen.Where(p => p.SteuercodeKennzeichen != 1 && p.Steuercode != p.SteuercodeOld).Count() +
                beleg.Zuschlaege.Where(z => z.SteuercodeKennzeichen != 1 && z.Steuercode != z.SteuercodeOld).Count()); // ' VorAC1R3 Vorher wurde SteuerSchluessel mit berücksichtigt, dies analog zu Beleganlage.MWStAenderungAnzeigen() jetzt geändert
            if (iNumberOfChanges > 0)
            {
                // VK Belege with a project number use the project text when the project has a
                // Schlussrechnung; every other case uses the general text.
                if (beleg.Erfassungsart == Erfassungsart.VK & !string.IsNullOrEmpty(beleg.VKProjektnummer))
                {
                    if (beleg.VKHatProjektMitSchlussRE)
                    {
                        beleg.Errors.AppendWarning(0, _strWarningProjektSteuercodeZuschlagChanged, iNumberOfChanges);
                    }
                    else
                        beleg.Errors.AppendWarning(0, _strWarningSteuercodeZuschlagChanged, iNumberOfChanges);
                }
                else
                    beleg.Errors.AppendWarning(0, _strWarningSteuercodeZuschlagChanged, iNumberOfChanges);

            }

        }


        /// <summary>
        ///  Zubehörtexte der Ursprungsaktionen aktualisieren
        /// </summary>
        /// <param name="belegPositionen"></param>
        /// <param name="beleg"></param>
        /// <param name="mandant"></param>
        // _____________________________________________________________
        private void ChangeZubehoerText(BelegPositionCollection belegPositionen, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg,
            Renlarex.OfficeLine.Engine.Mandant mandant)
        {
            // Walks the positions backwards with a short index and refreshes the accessory texts
            // of each Ursprungsaktion position.
            var count =(short)(belegPositionen.Count-1);

            var bEndeAnzeigeZubehoeraktion = false;
            var bdiOnly = false;
            for (var i = count; i >= 0; i = (short)(i - 1)) 
            {
                var pos = belegPositionen.ItemByIndex(i);
                if (BitOperations.IsTrue((int)pos.VKZubehoerKennung, (int)ZubehoerKennung.Ursprungsaktion))
                {
                    ChangeZubehoerTextDetail(belegPositionen, pos, beleg, mandant);
                    bEndeAnzeigeZubehoeraktion = true;
                }
                else if (BitOperations.IsTrue((int)pos.VKZubehoerKennung, (int)ZubehoerKennung.AktionsEnde))
                    bdiOnly = true;
                
            }
            // End-of-action markers are removed only when no Ursprungsaktion was found and at
            // least one marker exists.
            if (bEndeAnzeigeZubehoeraktion || !bdiOnly)
                return;
            var j = (short)(belegPositionen.Count - 1);
            // Walks backwards so removals do not shift positions still to be checked.
            for (int index1 = j; index1 >= 0; index1 = (short)(index1 - 1))
            {
                if (BitOperations.IsTrue((int)belegPositionen[index1].VKZubehoerKennung, (int)ZubehoerKennung.AktionsEnde))
                    belegPositionen.Remove(index1);
            }
        }

        // ________________________________________________________
        private void ChangeZubehoerTextDetail(BelegPositionCollection positionen, 
                                BelegPosition ursprungsPosition, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg,
                                Renlarex.OfficeLine.Engine.Mandant mandant)
        {
            // The Ug values come from an Ursprungstext block and go to article and Dienstleistung
            // positions; the Ag values come from an AktionsEnde block and decide whether text
            // positions stay.
            var strZubehoertextUg = string.Empty;
            var strZubehoertextHtmlUg = string.Empty;
            var strZubehoertextRtfUg = string.Empty;
            var strZubehoertextAg = string.Empty;
            var strZubehoertextHtmlAg = string.Empty;
            var strZubehoertextRtfAg = string.Empty;

            var count = (short)(positionen.Count-1);

            var bUrsprungsPosUebernommen = false;
            var bAktionsEndePosVorhanden = false;
            for (var i = count; i >= 0; i = (short)(i - 1)) 
            {
                var pos = positionen.ItemByIndex(i);
                // Only accessory positions of the same action are handled: VKZubehoerKennung not
                // 0, no Ursprungsaktion bit, and the same VKUrsprungsHandle as the given position.
                if (pos.VKZubehoerKennung != 0 && !BitOperations.IsTrue((int)pos.VKZubehoerKennung, (int)ZubehoerKennung.Ursprungsaktion)
                    && pos.VKUrsprungsHandle == ursprungsPosition.VKUrsprungsHandle)
                {
                    // The Zubehör kind picks the text block kind passed to GetZubehoertext;
                    // unlisted kinds give 0 and read no text.
                    short nTextBausteinArt;
                    switch (pos.VKZubehoerKennung)
                    {
                        case ZubehoerKennung.Dienstleistung:
                            nTextBausteinArt = 6;
                            break;
                        case ZubehoerKennung.Produkt:
                        case ZubehoerKennung.Dokument:
                            nTextBausteinArt = 8;
                            break;
                        case ZubehoerKennung.Downloadarchiv:
                            nTextBausteinArt = 5;
                            break;
                        case ZubehoerKennung.Kommentar:
                        case ZubehoerKennung.KommentarAktionsEnde:
                            nTextBausteinArt = 7;
                            break;
                        default:
                            nTextBausteinArt = 0;
                            break;
                    }

                    if (nTextBausteinArt > 0)
                    {
                        // Because the walk is backwards, a position only gets texts read at or
                        // after its own place in the list.
                        if (BitOperations.IsTrue((int)pos.VKZubehoerKennung, (int)ZubehoerKennung.Ursprungstext))
                            strZubehoertextUg = GetZubehoertext(3, nTextBausteinArt, ursprungsPosition, ref strZubehoertextHtmlUg, ref strZubehoertextRtfUg, ref beleg, mandant);
                        else if (BitOperations.IsTrue((int)pos.VKZubehoerKennung, (int)ZubehoerKennung.AktionsEnde))
                            strZubehoertextAg = GetZubehoertext(3, nTextBausteinArt, ursprungsPosition, ref strZubehoertextHtmlAg, ref strZubehoertextRtfAg, ref beleg, mandant);
                    }

                    // Article and Dienstleistung positions take the Ug texts as they stand, which
                    // may still be empty.
                    if (pos.Positionstyp == Positionstyp.Artikel || pos.Positionstyp == Positionstyp.Dienstleistung)
                    {
                        pos.VKZubehoertext = strZubehoertextUg;
                        pos.VKZubehoertextHtml = strZubehoertextHtmlUg;
                        pos.VKZubehoertextRtf = strZubehoertextRtfUg;
                        bUrsprungsPosUebernommen = true;
                    }
                    else if (pos.Positionstyp == Positionstyp.Textinformation)
                    {
                        // Text positions stay only when an AktionsEnde text was found; otherwise
                        // they are removed.
                        if (!string.IsNullOrEmpty(strZubehoertextAg))
                        {
                            var bAsignmentLangtextOccur = false;
                            if (!bAsignmentLangtextOccur)
                            {
                                const string strStatusmeldung = "Ende Zubehörblock";
                                // The Langtext becomes the fixed status text and its HTML and RTF
                                // forms are emptied.
                                pos.Langtext = strStatusmeldung;
                                pos.LangtextHtml = string.Empty;
                                pos.LangtextRtf = string.Empty;
                                bAsignmentLangtextOccur = true;
                            }
                            else
                            {
                                pos.Langtext = strZubehoertextAg;
                                pos.LangtextHtml = strZubehoertextHtmlAg;
                                pos.LangtextRtf = strZubehoertextRtfAg;
                            }
                            bAktionsEndePosVorhanden = true;
                        }
                        else
                            positionen.Remove(i);
                    }
                }
            }

            // Leftover end markers of this action are removed only when no article or
            // Dienstleistung position took a text and a kept text position exists.
            if (bUrsprungsPosUebernommen || !bAktionsEndePosVorhanden)
                return;
            var countX = (short)(positionen.Count - 1);
            for (var i = countX; i >= 0; i = (short)(i - 1)) 
            {
                var pos = positionen.ItemByIndex(i);
                if (BitOperations.IsTrue((int)pos.VKZubehoerKennung, (int)ZubehoerKennung.AktionsEnde) &&
                    !BitOperations.IsTrue((int)pos.VKZubehoerKennung, (int)ZubehoerKennung.Ursprungsaktion)
                    && pos.VKUrsprungsHandle == ursprungsPosition.VKUrsprungsHandle)
                {
                    positionen.Remove(i);
                }
            }
        }

        /// <summary>
        /// ' Zubehörtext ermitteln
        /// </summary>
        /// <param name="klasse"></param>
        /// <param name="bausteinArt"></param>
        /// <param name="position"></param>
        /// <param name="textHTML"></param>
        /// <param name="textRTF"></param>
        /// <param name="beleg"></param>
        /// <param name="mandant"></param>
        /// <returns></returns>        
        // _____________________________________________________________
        private string GetZubehoertext(
            short klasse, short bausteinArt, BelegPosition position,
            ref string textHTML, ref string textRTF,
            ref Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg, Renlarex.OfficeLine.Engine.Mandant mandant)
        {
            // HTML and RTF outputs are reset first, so they are empty whenever no text block is
            // found.
            var intAnsprechpartnerID = GetAnsprechpartnerID(ref beleg);
            textHTML = string.Empty;
            textRTF = string.Empty;

            var strSprache = beleg.Sprache;

            // A Beleg without Sprache falls back to the Mandant property 22.
            if (string.IsNullOrEmpty(strSprache))
                strSprache = ConversionHelper.ToString(mandant.PropertyManager.GetValue(22, true));

            //  SQL-Statement aufbauen
            var strSQLCommand = "SELECT [Text], TextHTML, TextRTF " +
                                "FROM ELBELORTextbausteine " +
                                " INNER JOIN ELBELORTextbausteineBelegarten " +
                                " ON ELBELORTextbausteine.Textbaustein=ELBELORTextbausteineBelegarten.Textbaustein AND ELBELORTextbausteine.Mandant=ELBELORTextbausteineBelegarten.Mandant " +
                                 "WHERE ELBELORTextbausteine.Mandant=" + mandant.Id + " AND Klasse=" + klasse + " AND " +
                                " Sprache=" + strSprache.ToSqlString() +
                                 " AND Art=" + bausteinArt + " AND Belegart=" + beleg.Belegart.Kennzeichen.ToSqlString();

            // Only the first matching text block is used; its plain, HTML and RTF texts all get
            // their placeholders replaced.
            using (var reader = mandant.MainDevice.GenericConnection.ExecuteReader(strSQLCommand))
            {
                if (reader.Read())
                {
                    var strText = reader.GetString("Text");
                    textHTML = reader.GetString("TextHTML");
                    textRTF = reader.GetString("TextRTF");

                    var strKonto = string.Empty;
                    var strKontoCode = string.Empty;

                    // Interessent Belege fill the placeholders with the address number and code I,
                    // others with A0Konto and code D.
                    if (beleg.VKIstInteressent)
                    {
                        // Das einzige Interessenten-Kontocode ist "I"
                        strKontoCode = "I";
                        strKonto = beleg.VKA0AdressNummer.ToString();
                    }
                    else
                    {
                        strKontoCode = "D";
                        strKonto = beleg.A0Konto;
                    }

                    // Looks up a Briefanrede for the contact chosen above and the address
                    // VKA0AdressNummer.
                    var strBriefanrede = GetBriefanrede(intAnsprechpartnerID, beleg.VKA0AdressNummer, mandant);

                    if (!string.IsNullOrEmpty(textHTML))
                        textHTML = BelegTexte.ErsetzePlatzhalter(mandant, textHTML, beleg, strKonto, strKontoCode, strBriefanrede, position.Artikelnummer, position.Bezeichnung1, position.Positionsnummer);

                    if (!string.IsNullOrEmpty(textRTF))
                        textRTF = BelegTexte.ErsetzePlatzhalter(mandant, textRTF, beleg, strKonto, strKontoCode, strBriefanrede, position.Artikelnummer, position.Bezeichnung1, position.Positionsnummer);

                    return BelegTexte.ErsetzePlatzhalter(mandant, strText, beleg, strKonto, strKontoCode, strBriefanrede, position.Artikelnummer, position.Bezeichnung1, position.Positionsnummer);
                }
            }
            // No matching text block gives an empty string.
            return string.Empty;
        }

        /// <summary>
        ///  ' Briefanrede aus ELBELORAnsprechpartner lesen bzw. Ansprache aus ELBELORAdressen wenn kein Ansprechpartnder
        /// </summary>
        /// <param name="ansprechpartnerID"></param>
        /// <param name="adresse"></param>
        /// <param name="mandant"></param>
        /// <returns></returns>
        // _____________________________________________________________
        private string GetBriefanrede(int ansprechpartnerID, int adresse, Renlarex.OfficeLine.Engine.Mandant mandant)
        {
            //  SQL-Abfrage aufbauen
            if (ansprechpartnerID > 0)
            {
                // A contact above 0 gives its Briefanrede from ELBELORAnsprechpartner; the lookup
                // returns the empty default when no row matches.
                var strBriefanrede = mandant.MainDevice.GenericConnection.Lookup.GetString("Briefanrede",
                    "ELBELORAnsprechpartner", " Mandant=" + mandant.Id + " AND Nummer=" + ansprechpartnerID, string.Empty);
                return strBriefanrede;
            }
            // Without a contact the Ansprache of the address is used, again with an empty default.
            var strAnsprache = mandant.MainDevice.GenericConnection.Lookup.GetString("Ansprache",
                    "ELBELORAdressen", " Mandant=" + mandant.Id + " AND Adresse=" + adresse, string.Empty);
            return strAnsprache;

        }

        /// <summary>
        ///  Ansprechpartner-Handle ermitteln
        /// </summary>
        /// <param name="beleg"></param>
        /// <returns></returns>
        // _____________________________________________________________
        private int GetAnsprechpartnerID(ref Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            // Without Lagerbuchung and FibuUebergabe the A0 contact is used; with Lagerbuchung
            // only, the A1 contact.
            if (beleg.Belegart.Lagerbuchung == false && beleg.Belegart.FibuUebergabe == false)
                return beleg.A0AnsprechpartnerHandle;
            if (beleg.Belegart.Lagerbuchung && beleg.Belegart.FibuUebergabe == false)
                return beleg.A1AnsprechpartnerHandle;
            // A Belegart whose GleichgewichtsStatistik has bit 4 set in absolute value uses the
            // invoice contact when it differs from the A0 contact: -6 gives 6, and 6 & 4 is 4.
            if (((Math.Abs(beleg.Belegart.GleichgewichtsStatistik) & 4) != 0) && (beleg.A0AnsprechpartnerHandle != beleg.RechnungAnsprechpartnerHandle))
                return beleg.RechnungAnsprechpartnerHandle;
            return beleg.A0AnsprechpartnerHandle;
        }


        /// <summary>
        /// Finds the debtor account for an Interessent address and moves the target to it,
        /// including its account group. Returns the account, or an empty string after adding an
        /// error when the address has none.
        /// </summary>
        private string Interessent2Kunde(Renlarex.OfficeLine.Engine.Mandant mandant, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg zielBeleg, int adressNummer)
        {
            string outString;
            var arrlist = new System.Collections.Generic.List<string>();
            var strGruppe = string.Empty;

            string strSql = "SELECT Kto,Gruppe FROM ELBELORKontokorrent WHERE Mandant=" + mandant.Id + " AND KtoArt='D' AND Adresse=" + adressNummer + " ORDER BY Kto";

            // All debtor accounts of the address are collected, ordered by Kto, and the first one
            // is used. The group comes from that same first row.
            var rd = mandant.MainDevice.GenericConnection.ExecuteReader(strSql);

            if (rd.HasRows)
            {    
                while (rd.Read())
                {
                    // The group is taken while the list is still empty, so it belongs to the first
                    // row.
                    if (arrlist.Count == 0)
                        strGruppe = rd.GetString("Gruppe");
                    arrlist.Add(rd.GetString("kto"));
                }
            }
            rd.Close();
            
            // An address without debtor accounts adds error 25020 to the target and changes
            // nothing else.
            if (arrlist.Count == 0)
            {
                zielBeleg.Errors.AppendError(25020, "Interessent hat keine Kundendaten. (Interessent2Kunde)");
                return string.Empty;
            }

            // The first account in Kto order is used.
            outString = arrlist[0];

            // EmpfaengerTyp is reset to 0 once an account was found.
            zielBeleg.DataServiceTransfer.EmpfaengerTyp = 0;

            {
                if (!string.IsNullOrEmpty(outString))
                {
                    zielBeleg.A0Konto = outString;

                    #region "Kontogruppe ziehen"

                    // An empty group leaves the target's Kontogruppe as it was.
                    if(!string.IsNullOrEmpty(strGruppe))
                        zielBeleg.Kontogruppe = strGruppe;

                    #endregion
                }
                
                // The Interessent flag is cleared once an account was found.
                zielBeleg.VKIstInteressent = false;
            }

            return outString;
        }

        /// <summary>
        /// Returns true only when the process has a project number and ELBELORProjekte holds that
        /// project for the Mandant with StatusRechnung 1.
        /// </summary>
        private bool ProjektClosedSchlussRE(Renlarex.OfficeLine.Engine.Mandant mandant, int vorID)
        {          
            var strprojektnummer = string.Empty;
            bool blnProjektClosed = false;
            
            string strSqlCmd = "SELECT Projektnummer " +
                               "FROM KHKVKVorgaenge " +
                               " WHERE VorID = " + vorID +
                               " AND Mandant = " + mandant.Id;

            using (var dr = mandant.MainDevice.GenericConnection.ExecuteReader(strSqlCmd))
            {
                if (dr.Read())
                    strprojektnummer = dr.GetString("Projektnummer");
            }

            // A process without a project number counts as not closed.
            if (!string.IsNullOrEmpty(strprojektnummer))
            {

                // Parameterized query; StatusRechnung is passed as byte 1.
                const string strSQLCmd2 = "SELECT StatusRechnung FROM ELBELORProjekte WHERE Projektnummer = @Projektnummer AND Mandant = @MandantID AND StatusRechnung = @StatusRechnung";

                var cmd = mandant.MainDevice.GenericConnection.CreateSqlStringCommand(strSQLCmd2);
                cmd.AppendInParameter("Projektnummer", typeof(string), strprojektnummer);
                cmd.AppendInParameter("MandantID", typeof(short), mandant.Id);
                cmd.AppendInParameter("StatusRechnung", typeof(byte), 1);

                using (var dr = cmd.ExecuteReader())
                {
                    if (dr.Read())
                        blnProjektClosed = true;
                }
            }
            return blnProjektClosed;
        }

        private void InitWaehrung(Renlarex.OfficeLine.Engine.Mandant mandant, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg, bool ChangeWkz)
        {
            Renlarex.OfficeLine.Engine.Waehrung wkz = null;
            var blnFloating = false;

            // Only a foreign currency is checked for a floating rate against the Mandant's own
            // currency in the Beleg's period.
            if (mandant.WaehrungsManager.IsFremdwaehrung(beleg.Wkz, -1))
            {
                wkz = mandant.WaehrungsManager.GetWaehrung(beleg.Wkz);

                if (wkz.IsFloating(beleg.Periode, mandant.WaehrungsManager.GetEigenwaehrung(-1)))
                    blnFloating = true;

            }

            // A floating rate is read for the period only for a new Beleg (Handle 0) or when
            // ChangeWkz asks for it; a fixed or home currency sets the rate to 0.
            if (blnFloating)
            {
                if (beleg.Handle == 0 || ChangeWkz)
                {
                    var rate = wkz.GetRate(mandant.Id, beleg.Periode);
                    beleg.Fremdwaehrungskurs = rate;
                }
            }
            else
                beleg.Fremdwaehrungskurs = 0;

        }

        /// <summary>
        /// Prüft, ob das Fälligkeitsdatum des Hauptzahlungsziels 
        /// vor dem Belegdatum liegt. 
        /// Wenn ja, dann wird das Fälligkeitsdatum auf das Belegdatum gesetzt.
        /// </summary>
        /// <param name="beleg"></param>
        private void InitValutaDate(Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            // Only a single payment term is adjusted: a due date of the 10th on a Beleg dated the
            // 15th becomes the 15th.
            if (beleg.ZKDs != null && beleg.ZKDs.Count == 1 && DateTime.Compare(beleg.Belegdatum, beleg.ZKDs[0].Faelligkeit) > 0)
            {
                beleg.ZKDs[0].Faelligkeit = beleg.Belegdatum;
            }
        }

        /// <summary>
        /// Änderung des Lieferatums 
        /// siehe auch VIADMP-25255 und VIADMP-25311
        /// </summary>
        /// <param name="zielbeleg"></param>
        /// <param name="belegOriginal"></param>
        private void LieferterminUpdate(Renlarex.OfficeLine.Wawi.BelegEngine.Beleg zielbeleg, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg belegOriginal)
        {
            // Delivery dates are copied only to targets that count neither as geliefert nor as
            // Retour.
            if (!zielbeleg.Belegart.GleichgewichtsStatistikGeliefert 
                && !zielbeleg.Belegart.GleichgewichtsStatistikRetour)           // VADMP-21950
            {
                zielbeleg.Liefertermin = belegOriginal.Liefertermin;
                zielbeleg.Lieferwoche = belegOriginal.Lieferwoche;

                // Article positions take the dates of the source position with the same
                // VorgangspositionsHandle, or the target header dates when none matches.
                foreach (var pos in zielbeleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                {
                    var posOriginal = belegOriginal.Positionen.FirstOrDefault(s => s.VorgangspositionsHandle == pos.VorgangspositionsHandle);
                    if (posOriginal != null)
                    {
                        pos.Liefertermin = posOriginal.Liefertermin;
                        pos.Lieferwoche = posOriginal.Lieferwoche;
                    }
                    else
                    {
                        pos.Liefertermin = zielbeleg.Liefertermin;
                        pos.Lieferwoche = zielbeleg.Lieferwoche;
                    }
                }

            }
        }

        /// <summary>
        /// Entfernt (löscht) alle Zielbelegpositionen, bei welchen die Quellbelegposition nicht in der belPosIds-Liste enthalten ist.
        /// </summary>
        /// <param name="zielbeleg">Zielbeleg</param>
        /// <param name="belPosIdList">Positionsreferenzen-Ids, bei denen die Zielbelegposition beibehalten wird.
        /// Ist die Liste leer oder empty, dann passiert nichts (alle Positionen bleiben bestehen).
        /// </param>
        private void RemoveAnderePositionen(Renlarex.OfficeLine.Wawi.BelegEngine.Beleg zielbeleg, IEnumerable<int> belPosIdList)
        {
            // A null or empty list removes nothing.
            if (belPosIdList == null)
                return;
            var belPosIds = belPosIdList.ToList();
            if (!belPosIds.Any())
                return;

            // Überzählige Positionen aus der Transformation am Ziel entfernen:
            for (var index = zielbeleg.Positionen.Count - 1; index >= 0; index--)
            {
                var pos = zielbeleg.Positionen[index];
                // Each position whose HandleReferenz is not in the list is removed, whatever its
                // Positionstyp; with IDs 11 and 13, positions referencing 11, 12 and 13 keep 11
                // and 13.
                if (!belPosIds.Contains(pos.HandleReferenz))
                {
                    // Removal goes through the delete collection keyed by CollectionKey, not by
                    // index.
                    zielbeleg.Positionen.RemoveAndAddToDeleteCollection(pos.CollectionKey);
                }
            }
        }

        #endregion

    }
}
