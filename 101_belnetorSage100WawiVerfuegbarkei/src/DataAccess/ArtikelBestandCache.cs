/*
 * Caches stock-over-time collections per article and characteristic, then turns them into
 * availability timelines that include what could be produced from components. GetBestand loads the
 * article and, depth first, all of its resources through ArtikelBestandFactory. It then rebuilds
 * the article's timeline from its components' shifted stock dates. Component timelines come from
 * GetBestand again, so the whole structure is prepared recursively. The instance keeps its state
 * across calls, so SetIgnoreBelIdVorbestellBeleg has to run before GetBestand for its document ID
 * to reach the stock loading.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Shared.Data;

using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    public class ArtikelBestandCache
    {
        /// <summary>
        /// Holds raw and prepared collections keyed by "Artikelnummer:AuspraegungId". Resources
        /// loaded by LoadCache land here before they are prepared.
        /// </summary>
        private readonly Dictionary<string, ArtikelBestandCollection> _artikelBestandCache;
        /// <summary>
        /// Keys whose collection has already been rebuilt by the Prepare methods. A key that is in
        /// the dictionary but not here has only been loaded.
        /// </summary>
        private readonly HashSet<string> _preparedKeys;
        /// <summary>
        /// Document ID handed to ArtikelBestandFactory. It is 0 unless the last
        /// SetIgnoreBelIdVorbestellBeleg call matched a qualifying document.
        /// </summary>
        private int _ignoreBelIdRefBeleg;

        public ArtikelBestandCache()
        {
            _artikelBestandCache = new Dictionary<string, ArtikelBestandCollection>();
            _preparedKeys = new HashSet<string>();
        }

        internal void SetIgnoreBelIdVorbestellBeleg(Mandant man, int ignoreBelIdRefBeleg)
        {
            if (_ignoreBelIdRefBeleg == ignoreBelIdRefBeleg) return;
            // Resets first, so a document that does not qualify leaves 0 instead of the previous
            // ID. Collections already cached keep the data they were loaded with.
            _ignoreBelIdRefBeleg = 0;

            var query = @"SELECT top 1 b.BelID FROM KHKVKBelege b WITH (ReadUnCommitted) inner join khkvkbelegarten ba WITH (ReadUnCommitted) on ba.Kennzeichen = b.Belegkennzeichen where ISNULL(ba.USER_VerfuegbarkeitVorbestellt, 0) = -1 and b.Mandant = @Mandant and b.belID = @ignoreBelIdRefBeleg";
            var result = man.MainDevice.ExecuteScalar<int>(query, new { Mandant = man.Id, ignoreBelIdRefBeleg });
            // A result of 0 means no document of a document type with
            // USER_VerfuegbarkeitVorbestellt set to -1 matched this ID for the client.
            if (result == 0) return;
            _ignoreBelIdRefBeleg = ignoreBelIdRefBeleg;
        }

        internal ArtikelBestandCollection GetBestand(Mandant man, ArtikelStructure artStructure, string kunde = "", string belegkennzeichen = "", bool checkOcDate = false)
        {
            // Customer, document type and checkOcDate are not part of the key, so the first call
            // for an article and characteristic decides what later calls receive.
            var key = string.Format("{0}:{1}", artStructure.ArtikelItem.Artikelnummer, artStructure.AuspraegungId);
            if (_preparedKeys.Contains(key)) return _artikelBestandCache[key];

            LoadCache(man, artStructure, kunde, belegkennzeichen, checkOcDate, _ignoreBelIdRefBeleg);
            // The key is marked as prepared before preparing starts. Preparation calls GetBestand
            // for the resources, so a structure that leads back to this key gets the collection as
            // it stands instead of recursing again.
            _preparedKeys.Add(key);

            PrepareProducibleBestand(man, _artikelBestandCache[key], artStructure);
            PrepareAvailableBestandHSL(_artikelBestandCache[key], artStructure);

            return _artikelBestandCache[key];
        }


        public bool IsNew
        {
            get { return _artikelBestandCache.Count == 0; }
        }

        private void LoadCache(Mandant man, ArtikelStructure art, string kunde, string belegkennzeichen, bool checkOcDate, int ignoreBelIdRefBeleg)
        {
            // Resources are loaded first, depth first, so every component collection exists before
            // the parent is prepared.
            foreach (var item in art.Ressourcen)
                LoadCache(man, item, kunde, belegkennzeichen, checkOcDate, _ignoreBelIdRefBeleg);

            var key = string.Format("{0}:{1}", art.ArtikelItem.Artikelnummer, art.AuspraegungId);
            // A component shared by several parents is loaded only once.
            if (_artikelBestandCache.ContainsKey(key)) return;

            var dummey = ArtikelBestandFactory.GetBestand(man, art, ignoreBelIdRefBeleg, checkOcDate, kunde, belegkennzeichen, art.Standort);
            _artikelBestandCache.Add(key, dummey);
        }

        private void PrepareAvailableBestandHSL(ArtikelBestandCollection list, ArtikelStructure artikelStr)
        {
            // Only hand bill-of-material articles go through this step.
            if (artikelStr.StuecklistenTyp != Stuecklistentyp.HandleStueckliste)
                return;

            foreach (var item in list)
            {
                // The producible quantity becomes the available one. For example, producible 5
                // turns into available 5 and producible 0.
                item.AvailableBestand = item.ProducibleBestand;
                item.AvailableBestandLoaded = item.ProducibleBestand;
                item.ProducibleBestand = decimal.Zero;
            }
        }

        private void PrepareProducibleBestand(Mandant man, ArtikelBestandCollection list, ArtikelStructure artikelStr)
        {

            // The last entry is the template for every rebuilt entry. With an empty list, a zero
            // template dated yesterday is used.
            var ekBestand = list.LastOrDefault() ?? new Artikelbestand() { Artikelnummer = artikelStr.ArtikelItem.Artikelnummer, AuspraegungId = artikelStr.AuspraegungId, Datum = DateTime.Now.Date.AddDays(-1) };
            var dates = GetPossableProductionChangesDates(man, ekBestand.Datum, artikelStr);
            // Combines the component change dates with the article's own dates. Duplicates are
            // removed below.
            dates.AddRange(list.Select(x => x.Datum));

            var newList = new ArtikelBestandCollection();
            foreach (var item in dates.Distinct().OrderBy(x => x))
            {
                var clone = ekBestand.Clone();
                clone.Datum = item;
                clone.LastWirkung = decimal.Zero;
                // Producible quantity is computed only from the first date production could
                // finish, which is the application date plus ProductionDays. Earlier dates keep
                // the template's value.
                if (item >= DateFunctions.AppDate.AddDays(artikelStr.ProductionDays))
                    clone.ProducibleBestand = GetProducableBestand(man, item, artikelStr);
                // Reads from the original list, which is why the list is only cleared after the
                // loop.
                clone.AvailableBestand = list.GetAvailableBestand(item);
                newList.Add(clone);
            }

            list.Clear();
            // The same list instance is refilled in place, so the reference held in the dictionary
            // stays valid.
            list.AddRange(newList.ToIncreasingList());
        }

        private decimal GetProducableBestand(Mandant man, DateTime abDatum, ArtikelStructure artikelStr)
        {
            // int.MaxValue is the starting value for the minimum and also marks that there are no
            // resources.
            var menge = new decimal(int.MaxValue);
            foreach (var item in artikelStr.Ressourcen)
            {
                // The component's timeline is shifted by the parent's production days before its
                // availability at abDatum is read.
                var artBest = GetBestand(man, item, "", "", false).ShiftWorkingDays(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikelStr.ProductionDays);

                // MengeInParent converts component stock into parent units. The scarcest component
                // limits the result, so components giving 12 and 7 yield 7.
                var tmpMenge = item.MengeInParent(artBest.GetAvailableBestand(abDatum));
                if (tmpMenge < menge) menge = tmpMenge;
            }

            // No resources gives 0, and a negative minimum such as -3 is clamped to 0.
            if (menge == new decimal(int.MaxValue)) return decimal.Zero;
            if (menge < decimal.Zero) return decimal.Zero;
            return menge;
        }

        private List<DateTime> GetPossableProductionChangesDates(Mandant man, DateTime abDatum, ArtikelStructure artikelStr)
        {
            List<DateTime> ret = new List<DateTime>();
            foreach (var child in artikelStr.Ressourcen)
            {
                var artBest = GetBestand(man, child, "", "", false)
                    .ShiftWorkingDays(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikelStr.ProductionDays);

                // Takes only dates after abDatum where LastWirkung or LastWirkungBestand is
                // non-negative, reduced to the date part.
                ret.AddRange(from artLager in artBest where artLager.Datum > abDatum && (artLager.LastWirkung >= decimal.Zero || artLager.LastWirkungBestand >= decimal.Zero) select artLager.Datum.Date);
            }
            return ret;
        }
    }
}
