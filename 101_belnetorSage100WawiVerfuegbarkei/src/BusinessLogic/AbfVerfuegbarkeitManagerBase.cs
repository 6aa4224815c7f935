/*
 * Base class for availability checks on a Beleg (document): it holds an article structure cache, a
 * stock cache and an error collection that is created on first use, and it reads the check type
 * from a user property of the document type. Subclasses implement the prepare, execute and stock
 * lookup steps. InitializeCache loads stock for every article position into the stock cache, and
 * ResetCache swaps in a new, empty one. AddErrorAbf flags a failed position and reports it
 * according to the check type. ReduceSicherheitsbestand walks positions and component lists down
 * to single articles, then lowers and saves the customer's matching safety stock.
 */
#region Usings

using System;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Shared.Data;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic.Main;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Shared;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Sicherheitsbestand;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Wawi.Tools;

#endregion

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{

    public abstract class AbfVerfuegbarkeitManagerBase : IAbfVerfuegbarkeitManager
    {
        #region Attributes

        /// <summary>
        /// Stock cache filled by InitializeCache and read again by the
        /// ReduceWhenSmallerThanLagerbestand branch; ResetCache replaces the instance, so earlier
        /// cached stock is dropped.
        /// </summary>
        internal ArtikelBestandCache _artikelBestandCacheLoaded;
        internal ArtikelStructureCache _artikelStructureCache;
        /// <summary>
        /// Backing field for Errors; it stays null until Errors is first read.
        /// </summary>
        internal ApplicationStateInfo _errors;
        /// <summary>
        /// Taken from the account field USER_LieferungChargenrein; it stays false when no account
        /// is found for the document.
        /// </summary>
        internal bool _oneChargePossible;

        #endregion


        #region Properties

        /// <summary>
        /// Set only by the constructor that takes a Beleg; the parameterless constructor leaves it
        /// at the enum's default value.
        /// </summary>
        internal Enums.PruefungVerfuegbarkeit CheckType { get; }

        internal Enums.BelegCheckMode BelegCheckMode { get; }

        #endregion

        #region Construct

        /// <summary>
        /// Constructor
        /// </summary>
        public AbfVerfuegbarkeitManagerBase()
        {
            // Both caches are created here, and the other constructor chains to this one, so every
            // instance starts with non-null caches.
            _artikelStructureCache = new ArtikelStructureCache();
            _artikelBestandCacheLoaded = new ArtikelBestandCache();
        }

        /// <summary>
        ///     Constructor
        /// </summary>
        public AbfVerfuegbarkeitManagerBase(Mandant man, Beleg beleg, Enums.BelegCheckMode belegCheckMode) : this()
        {
            BelegCheckMode = belegCheckMode;
            // A manual position check always gets Hinweismeldung; every other mode reads the check
            // type from the document type's user property that GetCheckField names.
            if (belegCheckMode != Enums.BelegCheckMode.PosManualCheck)
            {
                var checkField = belegCheckMode.GetCheckField();
                // An empty or blank field name yields 0 without reading any property.
                var checkInt = string.IsNullOrWhiteSpace(checkField)
                    ? 0
                    : ConversionHelper.ToInt16(beleg.Belegart.UserProperties(man)[checkField].Value);

                // The cast does not check the number; a value that matches no case in AddErrorAbf
                // only gets the position's error flag set there.
                CheckType = (Enums.PruefungVerfuegbarkeit) checkInt;
            }
            else
                CheckType = Enums.PruefungVerfuegbarkeit.Hinweismeldung;

            // The account is looked up by the document's A0Konto.
            var konto = EntityData.GetKontokorrentItem(man, beleg.A0Konto);
            if (konto != null)
                _oneChargePossible = ConversionHelper.ToBoolean(konto.UserDefinedFields["USER_LieferungChargenrein"].Value);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Created on first access and reused afterwards.
        /// </summary>
        public ApplicationStateInfo Errors => _errors ?? (_errors = new ApplicationStateInfo());

        /// <summary>
        ///     OneChargePossible
        /// </summary>
        public bool OneChargePossible => _oneChargePossible;

        #endregion


        #region Methods

        public abstract void PrepareVerfuegbarkeit(Mandant man, Beleg beleg);

        public abstract void ExecuteVerfuegbarkeit(Mandant man, Beleg beleg);

        public abstract ArtikelBestandCollection GetArtikelBestand(Mandant man, BelegPosition belPos);

        internal void InitializeCache(Mandant man, Beleg beleg)
        {
            // Only a cache that reports IsNew is filled, so repeated calls do nothing until
            // ResetCache supplies a new cache.
            if (!_artikelBestandCacheLoaded.IsNew)
                return;

            foreach (var belPos in beleg.Positionen.Where(a =>
                a.Positionstyp == Positionstyp.Artikel && !string.IsNullOrWhiteSpace(a.Artikelnummer)))
            {
                // This repeats the Where filter, so no position reaches it that the filter kept.
                if (belPos.Positionstyp != Positionstyp.Artikel || string.IsNullOrEmpty(belPos.Artikelnummer))
                    continue;

                var artikelstructure = _artikelStructureCache.GetArtikelStructure(man, belPos.ArtikelItem(man),
                    belPos.AuspraegungsHandle, PpsData.GetPpsVariante(man, belPos), belPos.Standort(),
                    belPos.Liefertermin);

                // A positive reference document handle is passed to the stock cache's setting that
                // ignores that Vorbestell document.
                if (belPos.Parent.HandleReferenzbeleg > 0)
                    _artikelBestandCacheLoaded.SetIgnoreBelIdVorbestellBeleg(man, belPos.Parent.HandleReferenzbeleg);

                // The result is discarded; the call serves to load the position's stock into the
                // cache. The last argument comes from the document type's property
                // USER_PruefeAuslieferungAb.
                _artikelBestandCacheLoaded.GetBestand(man, artikelstructure, belPos.Parent.A0Konto,
                    belPos.Parent.Kennzeichen,
                    ConversionHelper.ToBoolean(belPos.Parent.Belegart.UserProperties(man)["USER_PruefeAuslieferungAb"]
                        .Value));
            }
        }

        internal void ResetCache(Mandant man, Beleg beleg, bool initCache)
        {
            // With initCache false the new cache stays empty until InitializeCache runs.
            _artikelBestandCacheLoaded = new ArtikelBestandCache();
            if (initCache)
                InitializeCache(man, beleg);
        }

        internal void AddErrorAbf(Mandant man, BelegPosition belegPosition, Exception exception)
        {
            // The message combines the article number, the position number and the exception text.
            var msg = string.Format(Properties.Resources.ErrBelegPositionMengeNichtVerfuegbarAbf,
                belegPosition.Artikelnummer, belegPosition.Positionsnummer, exception.Message);

            // The position is flagged as failed with -1 before the switch, so this happens for
            // every check type.
            belegPosition.UserProperties["USER_VerfuegbarkeitIstFehler"].Value = -1;
            // Hinweismeldung only warns; both delete modes record an error; the last mode first
            // tries the default delivery date and records an error only if that fails. All of them
            // use code 25020.
            switch (CheckType)
            {
                case Enums.PruefungVerfuegbarkeit.Hinweismeldung:
                    TraceLog.LogWarning(msg);
                    Errors.AppendWarning(25020, msg);
                    break;
                case Enums.PruefungVerfuegbarkeit.LoeschenNachAbfrage:
                case Enums.PruefungVerfuegbarkeit.LoeschenDirekt:
                    TraceLog.LogError(msg);
                    Errors.AppendError(25020, msg);
                    break;
                case Enums.PruefungVerfuegbarkeit.StandardLieferterminOderLoeschenDirekt:
                    if (!BelegHelper.SetBelegPositionLieferterminDefault(man, belegPosition))
                    {
                        TraceLog.LogError(msg);
                        Errors.AppendError(25020, msg);
                    }
                    break;
            }
        }

        /// <summary>
        ///     Returns the article structure from the cache
        /// </summary>
        /// <param name="man"> Mandant </param>
        /// <param name="artikel"> article </param>
        /// <param name="auspraegungId"> Ausprägung id </param>
        /// <param name="variante"> variant </param>
        /// <param name="standort"> Standort </param>
        /// <param name="liefertermin"> delivery date </param>
        /// <returns> article structure, or null without cache </returns>
        public ArtikelStructure ArtikelStructure(Mandant man, ArtikelItem artikel, int auspraegungId, string variante,
            string standort, DateTime? liefertermin)
        {
            // Both constructors create the cache, so null is returned only when the field has been
            // cleared later.
            if (_artikelStructureCache == null)
                return null;
            return _artikelStructureCache.GetArtikelStructure(man, artikel, auspraegungId, variante, standort,
                liefertermin);
        }

        public void ReduceSicherheitsbestand(Mandant man, BelegPosition belPos)
        {
            // For a component list each entry is handled with the position's parent document;
            // otherwise the position's own article, quantities and quantity calculator are used.
            if (belPos.Stuecklistentyp == Stuecklistentyp.Kompontenliste)
            {
                foreach (var stck in belPos.Stueckliste)
                    ReduceSicherheitsbestand(man, stck, belPos.Parent);
            }
            else
            {
                var artikel = ArtikelStructure(man, belPos.ArtikelItem(man), belPos.AuspraegungsHandle,
                    PpsData.GetPpsVariante(man, belPos), belPos.Standort(), belPos.Liefertermin);
                ReduceSicherheitsbestand(man, artikel, belPos.Standort(), belPos.MengeBasis, belPos.MengeBasisLoad,
                    belPos.GetMengenCalculator(), belPos.Liefertermin, belPos.Parent);
            }
        }

        private void ReduceSicherheitsbestand(Mandant man, BelegStueckliste stck, Beleg beleg)
        {
            // A component list recurses into its sub-lists and does not handle its own article.
            if (stck.Stuecklistentyp == Stuecklistentyp.Kompontenliste)
            {
                foreach (var stueckliste in stck.Stuecklisten)
                    ReduceSicherheitsbestand(man, stueckliste, beleg);
                return;
            }

            // The article is loaded on the main device's connection and transaction, and a new
            // MengenCalculator is built for it, because a list entry does not provide one.
            var artikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                man.Id, stck.Artikelnummer, true);
            var mengenCalculator = new MengenCalculator(artikel);
            // Location and delivery date come from the list entry's parent position.
            var artikelStructure = ArtikelStructure(man, artikel, stck.AuspraegungsHandle,
                PpsData.GetPpsVariante(man, stck.Parent), stck.Parent.Standort(), stck.Parent.Liefertermin);
            ReduceSicherheitsbestand(man, artikelStructure, stck.Parent.Standort(), stck.MengeBasis, stck.MengeBasisLoad,
                mengenCalculator, stck.Parent.Liefertermin, beleg);
        }

        private void ReduceSicherheitsbestand(Mandant man, ArtikelStructure artikelStructure,
            string standort, decimal mengeBasis, decimal mengeBasisLoad, MengenCalculator mengenCalculator,
            DateTime liefertermin, Beleg abfBeleg)
        {
            //check for Sicherheitsbestand:
            var sicherheitsbestand = SicherheitsbestandData.GetKundeSicherheitsbestand(man,
                artikelStructure.ArtikelItem.Artikelnummer, artikelStructure.AuspraegungId, abfBeleg.A0Konto,
                abfBeleg.Kennzeichen, standort);

            // When nothing matches, the lookup is repeated with the Belegkennzeichen of the
            // referenced sales document. Processing stops if there is no reference, no such
            // document, or a blank Kennzeichen.
            if (sicherheitsbestand == null)
            {
                if(abfBeleg.HandleReferenzbeleg == 0)
                    return;

                var vkBeleg = AbfBelegDataProvider.GetBelegVerkauf(man, abfBeleg.HandleReferenzbeleg);
                if(vkBeleg == null || string.IsNullOrWhiteSpace(vkBeleg.BelegkennzeichenValue))
                    return; 
                
                sicherheitsbestand = SicherheitsbestandData.GetKundeSicherheitsbestand(man,
                    artikelStructure.ArtikelItem.Artikelnummer, artikelStructure.AuspraegungId, abfBeleg.A0Konto,
                    vkBeleg.BelegkennzeichenValue, standort);
                
                if(sicherheitsbestand == null)
                    return;
            }

            // A null setting counts as the enum's default value, and the None setting ends
            // processing without saving.
            if (sicherheitsbestand.BestandReduzieren.GetValueOrDefault() == Enums.ReduceSicherheitsbestand.None)
                return;
            // A stock of zero or below is not reduced further.
            if (sicherheitsbestand.Bestand <= 0)
                return;

            var reduce = 0M;
            switch (sicherheitsbestand.BestandReduzieren.GetValueOrDefault())
            {
                case Enums.ReduceSicherheitsbestand.Reduce:
                    // The quantity is the difference MengeBasis minus MengeBasisLoad, converted by
                    // the calculator; if it returns 3, a stock of 10 becomes 7.
                    reduce = mengenCalculator.GetMenge(mengeBasis - mengeBasisLoad, ArtikelMengenart.Basis, false);
                    break;
                case Enums.ReduceSicherheitsbestand.ReduceWhenSmallerThanLagerbestand:
                    var bestand = _artikelBestandCacheLoaded.GetBestand(man, artikelStructure, abfBeleg.A0Konto,
                        abfBeleg.Kennzeichen,
                        ConversionHelper.ToBoolean(abfBeleg.Belegart.UserProperties(man)["USER_PruefeAuslieferungAb"]
                            .Value));
                    // The reduction is safety stock minus available stock, so the result equals
                    // the available stock: safety 10, available 6 gives reduce 4 and a new stock
                    // of 6.
                    reduce = bestand.GetAvailableBestand(liefertermin.Date);
                    reduce = (sicherheitsbestand.Bestand ?? 0) - reduce;
                    break;
            }

            sicherheitsbestand.Bestand = sicherheitsbestand.Bestand - reduce;
            // The result is kept at zero or above, for example a stock of 2 reduced by 3 ends at
            // 0.
            if (sicherheitsbestand.Bestand < 0)
                sicherheitsbestand.Bestand = 0;
            // If more stock is available than the safety stock, reduce turns negative and raises
            // it, so this branch caps it at BestandUrsprung: safety 10, available 15, original 12
            // gives 12.
            if (sicherheitsbestand.BestandReduzieren ==
                Enums.ReduceSicherheitsbestand.ReduceWhenSmallerThanLagerbestand &&
                sicherheitsbestand.Bestand > sicherheitsbestand.BestandUrsprung)
                sicherheitsbestand.Bestand = sicherheitsbestand.BestandUrsprung;

            // Saving happens only when a reduction was computed; every earlier return leaves the
            // record unsaved.
            SicherheitsbestandData.Save(man, sicherheitsbestand);
        }

        #endregion
    }
}
