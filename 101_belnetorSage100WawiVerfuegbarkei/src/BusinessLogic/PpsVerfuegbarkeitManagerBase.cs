/*
 * Provides the shared state of PPS availability managers: a stock cache, an article structure
 * cache, the check mode and a lazily created error container. The constructor with a mandant reads
 * the check mode and forces it to no check when the configured check date lies after the order's
 * planned start. This is the same date rule the factory uses. Derived classes call InitializeCache
 * to load stock for all material lines once, and ResetCache to discard the cache and reload it.
 */
using System;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using Beleg = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg;
using Enums = belnetor.Sage100.Wawi.Verfuegbarkeit.Enums;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
	public abstract class PpsVerfuegbarkeitManagerBase : IPpsVerfuegbarkeitManager
	{
		internal ArtikelBestandCache _artikelBestandCacheLoaded;
		internal ArtikelStructureCache _artikelStructureCache;
		internal ApplicationStateInfo _errors;
		internal Enums.PruefModusVerfuegbarkeitPps _modusPruefungVerfuegbarkeit;

		public abstract void PrepareVerfuegbarkeit(Mandant man, Beleg beleg);

		public abstract void ExecuteVerfuegbarkeit(Mandant man, Beleg beleg);

		public abstract ArtikelBestandCollection GetArtikelBestandCollection(Mandant man, Beleg beleg, BelegPosition belPos);

		public PpsVerfuegbarkeitManagerBase()
		{
			_artikelStructureCache = new ArtikelStructureCache();
			_artikelBestandCacheLoaded = new ArtikelBestandCache();
		}

		public PpsVerfuegbarkeitManagerBase(Mandant man, Beleg beleg)
			: this()
		{
			_modusPruefungVerfuegbarkeit = (Enums.PruefModusVerfuegbarkeitPps)man.PropertyManager.GetValue(250204114).ToInt16();
			var standardPruefDatum = man.PropertyManager.GetValue(250204130).ToDateTime();
			// An invalid check date leaves the configured mode as it is.
			if (standardPruefDatum.Date.IsValidDate() && standardPruefDatum.Date > beleg.SollStarttermin.Date) _modusPruefungVerfuegbarkeit = Enums.PruefModusVerfuegbarkeitPps.KeinePruefung;
			_errors = null;
		}

		public ApplicationStateInfo Errors
		{
			get
			{
				// The container is created on first access, so the getter never returns null.
				if (_errors == null) _errors = new ApplicationStateInfo();
				return _errors;
			}
		}

		internal void InitializeCache(Mandant man, Beleg beleg)
		{
			// The cache loads only while it is still new, so repeated calls do not read stock
			// again.
			if (!_artikelBestandCacheLoaded.IsNew) return;
			foreach (var pos in beleg.PositionenMaterial())
			{
				// Each material line's structure is resolved for the order's variant and site at
				// the line's requirement date. Its stock is then loaded into the cache.
				var articleStructure = ArtikelStructure(man, pos.ArtikelItem(man), pos.AuspraegungsHandle, beleg.Variante, beleg.Standort(), pos.Bedarfstermin);
				_artikelBestandCacheLoaded.GetBestand(man, articleStructure, "", "", false);
			}
		}

		internal void ResetCache(Mandant man, Beleg beleg)
		{
			_artikelBestandCacheLoaded = new ArtikelBestandCache();
			InitializeCache(man, beleg);
		}

		public ArtikelStructure ArtikelStructure(Mandant man, ArtikelItem artikel, int auspraegungId, string variante, string standort, DateTime? liefertermin)
		{
			// The null-conditional operator yields null if the structure cache is null.
			return _artikelStructureCache?.GetArtikelStructure(man, artikel, auspraegungId, variante, standort, liefertermin);
		}
	}
}
