/*
 * Loads, edits and saves a batch (Charge) of an article variant for one Mandant, and gathers the
 * batch's related records into a single ChargeMainContainer. GetChargeMainContainer builds the
 * container from the batch header through GetChargeMainContainerIntern and runs the GARRITIX
 * "belnetorChargeMainContainerLoad" to fill master data. Only when deep is set does it call the
 * Read* methods, each of which appends rows to one of the container's collections. Save looks up
 * or creates the stored batch row, copies changed UI values onto it through CopyValuesFromUi and
 * upserts it, optionally inside a transaction it opens itself. The display methods clear one
 * collection and read it again, and the selection methods filter rows by the IsSelected and
 * IsDeleted flags in each row's Bag.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Chargen.GARRITIX;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using belnetor.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using ChargeData = belnetor.RENROZO.Chargen.ChargeData;
using ChargeItem = belnetor.RENROZO.Chargen.ChargeItem;
using ChargeSperrgrundItem = belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeSperrgrundItem;
using ChargeSonderfreigabeItem = belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeSonderfreigabeItem;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Helper
{
    public static class ChargeHelper
    {
        /// <summary>
        /// Builds the composite batch key from article number, variant id and batch, joined by
        /// "::". For example, "A100", 3 and "C7" give "A100::3::C7". ReadChargeWareneinsatz passes
        /// this key as the id for the goods-usage hierarchy queries.
        /// </summary>
        public static string GetAbaArtikelChargeKey(string artikelnummer, int auspraegungId, string charge)
        {
            return $"{artikelnummer}::{auspraegungId}::{charge}";
        }
        /// <summary>
        /// Same "::" format as the batch key, with the feature id as the last part. For example,
        /// "A100", 3 and 12 give "A100::3::12".
        /// </summary>
        public static string GetArtikelAnalysenMerkmalKey(string artikelnummer, int auspraegungId, int merkmalId)
        {
            return $"{artikelnummer}::{auspraegungId}::{merkmalId}";
        }
        /// <summary>
        /// Returns null when no batch header exists or when any step throws; the exception is
        /// logged and not passed on. With deep false, only the header, the derived fields and the
        /// GARRITIX master data are loaded, and every detail collection stays as the container
        /// constructor left it.
        /// </summary>
        public static ChargeMainContainer GetChargeMainContainer(Mandant man, string artikelnummer, int auspraegungId, string charge, bool deep)
        {
            try
            {
                // Null here means either that no header row was found or that the inner method
                // caught and logged an exception.
                ChargeMainContainer container = GetChargeMainContainerIntern(man, artikelnummer, auspraegungId, charge);
                if (container == null)
                    return null;

                // Stammdaten auslesen
                string garritix = "belnetorChargeMainContainerLoad";
                // Collects the errors and warnings reported by the GARRITIX run, so the code below
                // can tell a failed load from a load that only produced warnings.
                var appState = new ApplicationStateInfo();
                // The GARRITIX fills the container's master data. Errors from it are turned into an
                // exception, and that exception is caught below and ends as a null result.
                var dc = new GarritixContextChargeMainContainer(container, appState, false);
                // The context wraps the container itself, so the GARRITIX writes its master data
                // straight into the object that is returned.
                man.ExecuteGARRITIX(garritix, dc);
                if (appState.NumberOfErrors > 0)
                    throw new ApplicationException(appState.GetDescriptionSummary() + " - GARRITIX " + garritix);
                // Warnings from the GARRITIX do not stop loading; they are only logged.
                if (appState.Any())
                    TraceLog.LogWarning(appState.GetDescriptionSummary() + " - GARRITIX " + garritix);

                // Details nur bei deep
                if (!deep)
                    return container;
                // The Read* calls only append to their own collections, so on this freshly built
                // container each collection holds just that batch's rows. If any call throws, the
                // catch below returns null and the partly filled container is discarded.
                ReadChargeAnalysen(man, container);
                ReadChargeKommissionierungen(man, container);
                ReadChargeLagerbewegungen(man, container);
                ReadChargeReferenzenEkVk(man, container);
                ReadChargeSperrgruende(man, container);
                ReadChargeSonderfreigaben(man, container);
                ReadChargeVersandeinheiten(man, container);
                ReadChargeWareneinsatz(man, container);
                ReadChargeSerienNrWareneinsatz(man, container);
                ReadChargeSeriennummern(man, container);
                ReadChargeVerpackVOrder(man, container);
                ReadChargeVerpackVStatistik(man, container);
                return container;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                return null;
            }
        }

        /// <summary>
        /// Builds the container from the header row and adds values the header does not carry:
        /// matchcode, variant text, newest special release, newest block reason and production
        /// quantity. Any exception is logged and turned into null.
        /// </summary>
        private static ChargeMainContainer GetChargeMainContainerIntern(Mandant man, string artikelnummer, int auspraegungId, string charge)
        {
            try
            {
                // Header
                var chargeHeader = ChargeData.Get(
                    man.MainDevice.RealConnection(),
                    man.Id,
                    artikelnummer,
                    auspraegungId,
                    charge,
                    man.MainDevice.RealTransaction());
                // With no header row, null is returned before any derived value is read, and the
                // caller then skips the GARRITIX.
                if (chargeHeader == null)
                    return null;
                var chargeMain = new ChargeMainContainer(chargeHeader);


                // Matchcode and variant text are looked up per article and variant for display;
                // they are not part of the header row.
                chargeMain.Matchcode = Data.ArtikelData.GetArtikelMatchcode(man, chargeMain.Artikel);
                chargeMain.AuspraegungText = man.WawiMethods.GetArtikelVariantenText(
                    chargeMain.AuspraegungId,
                    ArtikelVariantenTextType.LanguageDependent,
                    chargeMain.Artikel);

                // Die neueste Sonderfreigabe davon
                var ssfre = ChargeSonderfreigabeData.GetAktiv(
                    man.MainDevice.RealConnection(),
                    man.MainDevice.RealTransaction(),
                    man.Id,
                    chargeMain.Artikel,
                    chargeMain.AuspraegungId,
                    chargeMain.Charge)
                    .OrderByDescending(c => c.FreigabeDatum)
                    .FirstOrDefault();
                // Only the active special release with the latest FreigabeDatum is kept. For
                // example, with active releases dated in March and in May, the May entry's
                // Bezeichnung is used. With none, Sonderfreigabe becomes null.
                chargeMain.Sonderfreigabe = ssfre?.Bezeichnung;

                // Der neueste Sperrgrund
                var sperr = ChargeSperrgrundData.GetAktiv(
                    man.MainDevice.RealConnection(),
                    man.MainDevice.RealTransaction(),
                    man.Id,
                    chargeMain.Artikel,
                    chargeMain.AuspraegungId,
                    chargeMain.Charge)
                    .OrderByDescending(c => c.GesperrtDatum)
                    .FirstOrDefault();
                // Same rule for block reasons, ordered by GesperrtDatum. The Kommentar of the
                // newest active one is kept, or null when there is none.
                chargeMain.SperrgrundKommentar = sperr?.Kommentar;

                // User Fertigungsmenge
                if (ConversionHelper.ToDecimal(chargeMain.UserDefinedFields["USER_Fertigungsmenge"].Value) > 0)
                {
                    // A user field value above 0 takes precedence over the production data.
                    chargeMain.UserFertigungsmenge = ConversionHelper.ToDecimal(chargeMain.UserDefinedFields["USER_Fertigungsmenge"].Value);
                }
                else
                {
                    // When the user field converts to 0 or less, the quantity is read from PPS
                    // data for this batch. A null FaBelId is passed as 0.
                    chargeMain.UserFertigungsmenge = Data.PpsData.GetChargeFertigungsMenge(
                        man,
                        chargeMain.Artikel,
                        chargeMain.AuspraegungId,
                        chargeMain.Charge,
                        chargeMain.FaBelId ?? 0);
                }
                return chargeMain;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                return null;
            }
        }

        /// <summary>
        /// Writes the UI values of chargeMain to the stored batch row, creating the row first if it
        /// does not exist. With useOwnTrans, the method opens, commits and on failure rolls back
        /// its own transaction. Without it, the writes stay in whatever transaction the caller
        /// holds. Exceptions are logged and rethrown, and errors is only read here, never filled.
        /// </summary>
        public static bool Save(Mandant man, ChargeMainContainer chargeMain, bool useOwnTrans, ApplicationStateInfo errors, out string focusUuid)
        {
            if (man == null)
                throw new ArgumentNullException(nameof(man));
            if (chargeMain == null)
                throw new ArgumentNullException(nameof(chargeMain));
            // The out parameter is set to empty at the start and is not assigned anywhere else in
            // this method.
            focusUuid = String.Empty;

            // True only while this method owns an open transaction. The finally block rolls back
            // whenever it is still true, which covers exceptions and the early false return.
            bool fTransOpen = false;
            if (String.IsNullOrEmpty(chargeMain.Artikel) ||
                String.IsNullOrEmpty(chargeMain.Charge))
            {
                // Validation runs before a transaction is opened, so a rejected call leaves
                // nothing to roll back.
                throw new OfficeLineException(25020, "Artikelnummer und/oder Charge ist leer.");
            }
            try
            {
                if (useOwnTrans)
                {
                    man.MainDevice.GenericConnection.BeginTransaction();
                    fTransOpen = true;
                }

                // Stammdaten bestimmen
                var chargeZiel = ChargeData.Get(
                    man.MainDevice.RealConnection(),
                    man.Id,
                    chargeMain.Artikel,
                    chargeMain.AuspraegungId,
                    chargeMain.Charge,
                    man.MainDevice.RealTransaction());
                // Set by CopyValuesFromUi below; an upsert happens only when it becomes true.
                bool? fUpdated = null;

                // Charge nicht gefunden, daher neu anlegen
                if (chargeZiel == null)
                {
                    // Creation uses the Shared ChargeData type, while lookups use the aliased
                    // RENROZO ChargeData. The new row carries the key fields and Verfallsdatum;
                    // the remaining UI values are copied onto it afterwards.
                    var itemNeu = belnetor.Shared.Data.ChargeData.Create(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, chargeMain.Artikel, chargeMain.AuspraegungId, chargeMain.Charge, chargeMain.Verfallsdatum);
                    belnetor.Shared.Data.ChargeData.Upsert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), new[] { itemNeu });

                    // Read again after creation so that chargeZiel is the stored row in its lookup
                    // form. If it still cannot be found, the throw below triggers a rollback of
                    // the insert when this method owns the transaction.
                    chargeZiel = ChargeData.Get(
                        man.MainDevice.RealConnection(),
                        man.Id,
                        chargeMain.Artikel,
                        chargeMain.AuspraegungId,
                        chargeMain.Charge,
                        man.MainDevice.RealTransaction());

                    if (chargeZiel == null)
                        throw new OfficeLineException(25020, "Charge '" + chargeMain.AbaArtikelCharge + "' nicht gefunden.");
                }

                // Änderungen übernehmen
                fUpdated = ChargeHelper.CopyValuesFromUi(chargeMain, chargeZiel);

                // Bearbeiten
                if (fUpdated == true)
                {
                    // The upsert only runs when at least one compared value differed; an unchanged
                    // batch causes no write.
                    belnetor.Shared.Data.ChargeData.Upsert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), new List<ChargeItem> { chargeZiel });
                    TraceLog.LogVerbose("Charge '" + chargeMain.AbaArtikelCharge + "' gespeichert.");
                }
                else
                    TraceLog.LogVerbose("Charge '" + chargeMain.AbaArtikelCharge + "': keine Änderungen vorhanden.");

                // When the caller's state holds errors, false is returned. With an own
                // transaction, fTransOpen is still true at this point, so the finally block rolls
                // back the upsert done above.
                if (errors.NumberOfErrors > 0)
                {
                    return false;
                }
                if (fTransOpen)
                {
                    // A connection already marked for rollback is not committed. The throw leads
                    // through catch and finally, where the transaction is rolled back.
                    if (man.MainDevice.GenericConnection.PendingRollback)
                        throw new OfficeLineException(25020, "Transaktion wurde verworfen. (PendingRollback)");
                    man.MainDevice.GenericConnection.CommitTransaction();
                    // Cleared after the commit so the finally block does not try to roll back a
                    // committed transaction.
                    fTransOpen = false;
                }
                return true;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                // The catch block logs and rethrows; the finally block then runs and rolls back if
                // this method still owns the transaction.
                throw;
            }
            finally
            {
                if (fTransOpen)
                    man.MainDevice.GenericConnection.RollbackTransaction();
            }
        }

        /// <summary>
        /// Kopiert die Werte aus chargeMain nach chargeItemZiel, wenn sie abweichen
        /// </summary>
        /// <returns>true bei veränderungen</returns>
        private static bool CopyValuesFromUi(ChargeMainContainer chargeMain, ChargeItem chargeItemZiel)
        {
            // Compares each field and copies it only when it differs, so the result tells Save
            // whether an upsert is needed. For example, if only Langtext changed, only Langtext is
            // set and the result is true. String.Equals compares ordinally, and both String.Equals
            // and object.Equals treat two nulls as equal.
            bool fChanged = false;

            // Langtext
            if (!String.Equals(chargeMain.Langtext, chargeItemZiel.Langtext))
            {
                chargeItemZiel.Langtext = chargeMain.Langtext;
                fChanged = true;
            }

            // Verfallsdatum
            if (!object.Equals(chargeMain.Verfallsdatum, chargeItemZiel.Verfallsdatum))
            {
                chargeItemZiel.Verfallsdatum = chargeMain.Verfallsdatum;
                fChanged = true;
            }

            // Charge Extern
            if (!String.Equals(chargeMain.ChargeExtern, chargeItemZiel.ChargeExtern))
            {
                chargeItemZiel.ChargeExtern = chargeMain.ChargeExtern;
                fChanged = true;
            }

            // Charge Extern Bemerkung
            if (!String.Equals(chargeMain.ChargeExternBemerkung, chargeItemZiel.ChargeExternBemerkung))
            {
                chargeItemZiel.ChargeExternBemerkung = chargeMain.ChargeExternBemerkung;
                fChanged = true;
            }

            // MaschinenNr
            if (!String.Equals(chargeMain.MaschinenNr, chargeItemZiel.MaschinenNr))
            {
                chargeItemZiel.MaschinenNr = chargeMain.MaschinenNr;
                fChanged = true;
            }

            // IstInaktiv
            if (!object.Equals(chargeMain.IstInaktiv, chargeItemZiel.IstInaktiv))
            {
                chargeItemZiel.IstInaktiv = chargeMain.IstInaktiv;
                fChanged = true;
            }

            // Benutzerdefinierte Felder
            if (ChargeMainContainer.SupportsUserFields)
            {
                // Only user fields that are present in both collections are compared. Fields that
                // exist only on the target row keep their stored values.
                if (chargeMain.UserDefinedFields != null && chargeItemZiel.UserDefinedFields != null)
                {
                    foreach (var field in chargeMain.UserDefinedFields.Where(c => chargeItemZiel.UserDefinedFields.Contains(c.Field)))
                    {
                        var field2 = chargeItemZiel.UserDefinedFields[field.Field];

                        // Pairs that are both null, or that IsIdentical reports as identical, are
                        // skipped without any conversion.
                        if ((field2.Value == null && field.Value == null) || field2.IsIdentical(field))
                            continue;

                        // A field whose value cannot be converted is taken over as it is, since the
                        // raw values already differ, and it sets fChanged.
                        try
                        {
                            // Values are compared after conversion to the field's type. Raw values
                            // that differ but convert to the same bool, date, decimal or string
                            // are therefore not counted as a change, and the stored value is left
                            // as it is.
                            switch (field.Type)
                            {
                                case UserDefinedFieldTypEnum.Bool:
                                    if (!object.Equals(field2.GetValue<bool>(), field.GetValue<bool>()))
                                    {
                                        field2.Value = field.Value;
                                        fChanged = true;
                                    }
                                    break;
                                case UserDefinedFieldTypEnum.Date:
                                    if (!object.Equals(Conversion.ToNullableDateTime(field2.Value, false), Conversion.ToNullableDateTime(field.Value, false)))
                                    {
                                        field2.Value = field.Value;
                                        fChanged = true;
                                    }
                                    break;
                                case UserDefinedFieldTypEnum.Menge:
                                    if (!object.Equals(field2.GetValue<decimal>(), field.GetValue<decimal>()))
                                    {
                                        field2.Value = field.Value;
                                        fChanged = true;
                                    }
                                    break;
                                case UserDefinedFieldTypEnum.Text:
                                    if (!String.Equals(field2.GetString(), field.GetString()))
                                    {
                                        field2.Value = field.Value;
                                        fChanged = true;
                                    }
                                    break;
                                default:
                                    // Field types without their own case are compared by their
                                    // string form.
                                    if (!String.Equals(ConversionHelper.ToString(field2.Value, true), ConversionHelper.ToString(field.Value, true)))
                                    {
                                        field2.Value = field.Value;
                                        fChanged = true;
                                    }
                                    break;
                            }
                        }
                        catch
                        {
                            field2.Value = field.Value;
                            fChanged = true;
                        }
                    }
                }
            }
            // True if any standard field or user field was copied onto the target row.
            return fChanged;
        }

        #region Versandeinheiten anzeigen

        /// <summary>
        /// Reloads only the shipping units. Clear is needed because ReadChargeVersandeinheiten
        /// appends, and without it every call would duplicate the rows. Unlike
        /// GetChargeMainContainer, exceptions are rethrown after logging.
        /// </summary>
        public static void ChargenVersandeinheitenAnzeigen(Mandant man, ChargeMainContainer chargeMain)
        {
            try
            {
                chargeMain.Versandeinheiten.Clear();
                // Positionen laden
                ReadChargeVersandeinheiten(man, chargeMain);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        #endregion
        #region Analysenmerkmale anzeigen

        /// <summary>
        /// Reloads only the analysis rows, clearing first for the same reason as the shipping
        /// units, and rethrows after logging.
        /// </summary>
        public static void ChargenAnalysenmerkmaleAnzeigen(Mandant man, ChargeMainContainer chargeMain)
        {
            try
            {
                chargeMain.Analysen.Clear();
                // Positionen laden
                ReadChargeAnalysen(man, chargeMain);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        #endregion

        #region Wareneinsatz

        /// <summary>
        /// Picks the In or Out goods-usage list and keeps rows whose Bag has IsSelected set to true
        /// and IsDeleted absent or false. A row without IsSelected is excluded. The result is a new
        /// list that holds the same item objects.
        /// </summary>
        public static IList<WareneinsatzItem> GetSelectedWareneinsatzItems(ChargeMainContainer chargeMain, bool wareneinsatzIn)
        {
            var wereneinsatzItems = wareneinsatzIn ? chargeMain.WareneinsatzIn : chargeMain.WareneinsatzOut;
            var sperren = wereneinsatzItems.Where(p =>
                p.Bag.ExistParameter("IsSelected") &&
                    Renlarex.Core.Tools.ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]) &&
                    (!p.Bag.ExistParameter("IsDeleted") || !Renlarex.Core.Tools.ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])))
                .ToList();
            return sperren;
        }

        #endregion

        #region Sperrgründe

        /// <summary>
        /// Same selection rule as for goods usage, applied to the block reasons.
        /// </summary>
        public static IList<ChargeSperrgrundItem> GetSelectedSperrgrundItems(ChargeMainContainer chargeMain)
        {
            var sperren = chargeMain.Sperrgruende.Where(p =>
                p.Bag.ExistParameter("IsSelected") &&
                    Renlarex.Core.Tools.ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]) &&
                    (!p.Bag.ExistParameter("IsDeleted") || !Renlarex.Core.Tools.ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])))
                .ToList();
            return sperren;
        }

        #endregion

        /// <summary>
        /// Builds one analysis item per analysis record, ordered by AnalysenReferenz and then
        /// MerkmalGruppe. Each item is given its feature record, looked up by MerkmalID in a
        /// separate query, and then fills its values.
        /// </summary>
        private static void ReadChargeAnalysen(Mandant man, ChargeMainContainer container)
        {
            var analysenBelege = ChargeAnalyseData.GetList(
                man.MainDevice.RealConnection(),
                man.MainDevice.RealTransaction(),
                man.Id,
                container.Artikel,
                container.AuspraegungId,
                container.Charge).ToList();

            // OrderBy and ThenBy keep records with equal keys in the order the query returned
            // them.
            analysenBelege = analysenBelege
                .OrderBy(p => p.AnalysenReferenz)
                .ThenBy(p => p.MerkmalGruppe)
                .ToList();

            var analysen = new List<ChargeAnalysenItem>();
            analysenBelege.ForEach(p => analysen.Add(new ChargeAnalysenItem(man, p)));

            analysen.ForEach(p =>
            {
                p.AnalysenMerkmal = new AnalysenMerkmaleItem(man,
                    AnalyseMerkmalData.Get(
                        man.MainDevice.RealConnection(),
                        man.MainDevice.RealTransaction(),
                        man.Id,
                        p.MerkmalID));

                p.FillValues(false);
            });

            // Items are added only after every item has been built, so an exception above leaves
            // container.Analysen unchanged.
            analysen.ForEach(p => container.Analysen.Add(p));
        }
        private static void ReadChargeKommissionierungen(Mandant man, ChargeMainContainer container)
        {
            // The result is appended to the existing collection without clearing it first.
            var result = Data.KommissionierungData.GetChargeKommissionierungen(man, container.Artikel, container.AuspraegungId, container.Charge);
            result.ToList().ForEach(p => container.Kommissionierungen.Add(p));
        }
        private static void ReadChargeLagerbewegungen(Mandant man, ChargeMainContainer container)
        {
            var result = Data.LagerbewegungenData.GetChargeLagerbewegungen(man, container.Artikel, container.AuspraegungId, container.Charge);
            result.ToList().ForEach(p => container.Lagerbewegungen.Add(p));
        }
        private static void ReadChargeReferenzenEkVk(Mandant man, ChargeMainContainer container)
        {
            // Purchase references are queried with Erfassungsart.BestellungAuftragsbezogenNeu and
            // sales references with Erfassungsart.Auftrag, in two separate calls that fill two
            // separate collections.
            var result = Data.AbfBelegeData.GetChargeReferenzenEkVk(man, Erfassungsart.BestellungAuftragsbezogenNeu, container.Artikel, container.AuspraegungId, container.Charge);
            result.ToList().ForEach(p => container.ReferenzenEk.Add(p));
            result = Data.AbfBelegeData.GetChargeReferenzenEkVk(man, Erfassungsart.Auftrag, container.Artikel, container.AuspraegungId, container.Charge);
            result.ToList().ForEach(p => container.ReferenzenVk.Add(p));
        }
        /// <summary>
        /// Public and append-only, so a caller refreshing the block reasons has to clear
        /// container.Sperrgruende first or the rows will be duplicated.
        /// </summary>
        public static void ReadChargeSperrgruende(Mandant man, ChargeMainContainer container)
        {
            var list = ChargeSperrgrundData.GetList(
                man.MainDevice.RealConnection(),
                man.MainDevice.RealTransaction(),
                man.Id,
                container.Artikel,
                container.AuspraegungId,
                container.Charge).ToList();

            // Each record is wrapped in a ChargeSperrgrundItem, whose Bag carries the selection
            // flags read by GetSelectedSperrgrundItems.
            list.ForEach(p => container.Sperrgruende.Add(new ChargeSperrgrundItem(p)));
        }
        /// <summary>
        /// Public and append-only like ReadChargeSperrgruende, with each record wrapped in a
        /// ChargeSonderfreigabeItem.
        /// </summary>
        public static void ReadChargeSonderfreigaben(Mandant man, ChargeMainContainer container)
        {
            var list = ChargeSonderfreigabeData.GetList(
                man.MainDevice.RealConnection(),
                man.MainDevice.RealTransaction(),
                man.Id,
                container.Artikel,
                container.AuspraegungId,
                container.Charge).ToList();

            list.ForEach(p => container.Sonderfreigaben.Add(new ChargeSonderfreigabeItem(p)));
        }
        private static void ReadChargeVersandeinheiten(Mandant man, ChargeMainContainer container)
        {
            var result = Data.PaletteData.GetChargeVersandeinheiten(man, container.Artikel, container.AuspraegungId, container.Charge);
            result.ToList().ForEach(p => container.Versandeinheiten.Add(p));
        }
        private static void ReadChargeWareneinsatz(Mandant man, ChargeMainContainer container)
        {
            // The goods-usage queries identify the batch by the composite key, for example
            // "A100::3::C7", rather than by separate columns.
            string waId = GetAbaArtikelChargeKey(container.Artikel, container.AuspraegungId, container.Charge);

            // Incoming and outgoing hierarchies come from two queries on the same key and go into
            // separate collections.
            var whIn = WareneinsatzChargenData.GetHierarchieIn(
                man.MainDevice.RealConnection(),
                man.MainDevice.RealTransaction(),
                man.Id,
                waId,
                1);
            whIn.ToList().ForEach(p => container.WareneinsatzIn.Add(new WareneinsatzItem(p)));

            var whOut = WareneinsatzChargenData.GetHierarchieOut(
                man.MainDevice.RealConnection(),
                man.MainDevice.RealTransaction(),
                man.Id,
                waId,
                1);
            whOut.ToList().ForEach(p => container.WareneinsatzOut.Add(new WareneinsatzItem(p)));
        }
        private static void ReadChargeSerienNrWareneinsatz(Mandant man, ChargeMainContainer container)
        {
            // The second argument is true here and false in the next call; all other arguments are
            // the same in both calls.
            var whIn = Data.SerienNrWareneinsatzData.GetChargeChargenSerienNrWareneinsatzInOut(
                man,
                true,
                container.Artikel,
                container.AuspraegungId,
                container.Charge,
                true,
                false,
                1000,
                true).ToList();
            var whOut = Data.SerienNrWareneinsatzData.GetChargeChargenSerienNrWareneinsatzInOut(
                man,
                false,
                container.Artikel,
                container.AuspraegungId,
                container.Charge,
                true,
                false,
                1000,
                true).ToList();
            // Ids are renumbered from 1 for each direction, overwriting any Id from the query. For
            // example, three incoming rows get 1, 2 and 3, and the outgoing rows start again at 1.
            int id = 0;
            foreach (var i in whIn)
            {
                i.Id = ++id;
                container.SerienNrWareneinsatzIn.Add(i);
            }
            id = 0;
            foreach (var o in whOut)
            {
                o.Id = ++id;
                container.SerienNrWareneinsatzOut.Add(o);
            }
        }
        private static void ReadChargeSeriennummern(Mandant man, ChargeMainContainer container)
        {
            // Serial numbers are appended to the existing collection without clearing it first.
            var result = Data.PpsData.GetChargeSeriennummern(man, container.Artikel, container.AuspraegungId, container.Charge);
            result.ToList().ForEach(p => container.Seriennummern.Add(p));
        }
        private static void ReadChargeVerpackVOrder(Mandant man, ChargeMainContainer container)
        {
            // Only article and batch are passed, without AuspraegungId.
            var result = Data.VerpackungVOrderData.GetList(man, container.Artikel, container.Charge);
            result.ToList().ForEach(p => container.VerpackVOrder.Add(p));
        }
        private static void ReadChargeVerpackVStatistik(Mandant man, ChargeMainContainer container)
        {
            // Queried by article and batch only, like the packaging orders above.
            var result = Data.VerpackungVStatistikData.GetList(man, container.Artikel, container.Charge);
            result.ToList().ForEach(p => container.VerpackVStatistik.Add(p));
        }
    }
}
