/*
 * Reads the pallet data of one document from five tables (pallets, load carriers, pallet
 * positions, batches, serial numbers), each with a VK or EK prefix, and links the rows into object
 * trees. It then splits those trees over the document, its lines and its BOM parts. Each level
 * keeps a working collection and a separate clone taken at load time. Upsert compares the two per
 * level and turns every difference into a delete of the stored rows plus an insert of the working
 * rows, all run in one transaction. The rest of the code works on the same cached collections: it
 * adds or removes pallets, computes weights and pallet counts, assigns running numbers and sets
 * shipped flags.
 */
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
	/// <summary>
	/// Static data access for pallet assignments of one document. Each row is keyed by BelID,
	/// BelPosID and BelPosStID: a position of 0 means the document level and a part of 0 means the
	/// line level. Loaded collections are cached in the GARRITIX properties of the document, line or
	/// part, so later calls never reach the database again.
	/// </summary>
	public static class PalettenDataAbf
	{
		#region helper

		/// <summary>
		/// Row type for the pallet table. The three extra key columns let Dapper map them from the
		/// select * result, and let the distribute helpers and GetPalettenFromReferenz match rows
		/// by line and part. GetPalettenFromReferenz casts items back to this type, which works
		/// because Get only creates instances of it.
		/// </summary>
		private class AbfPaletteItem : PaletteItem
		{
			public int BelID { get; set; }
			public int BelPosID { get; set; }
			public int BelPosStID { get; set; }
		}

		/// <summary>
		/// The position, batch, serial and load carrier row types below carry the same three key
		/// columns for the same reason. Child rows can then be matched to their parent on the full
		/// document key and not only on Versandeinheit and Belegjahr.
		/// </summary>
		private class AbfPalettePosItem : PalettePosItem
		{
			public int BelID { get; set; }
			public int BelPosID { get; set; }
			public int BelPosStID { get; set; }
		}

		private class AbfPalettePosChargenItem : PalettePosChargeItem
		{
			public int BelID { get; set; }
			public int BelPosID { get; set; }
			public int BelPosStID { get; set; }
		}

		private class AbfPalettePosSerienNrItem : PalettePosSerienNummerItem
		{
			public int BelID { get; set; }
			public int BelPosID { get; set; }
			public int BelPosStID { get; set; }
		}

		private class AbfPaletteLadungstraegerItem : LadungstraegerItem
		{
			public int BelID { get; set; }
			public int BelPosID { get; set; }
			public int BelPosStID { get; set; }
		}

		/// <summary>
		/// Nested scan: for each pallet position, appends every batch row that agrees on all six
		/// key fields. The rows are appended, not replaced, so running this twice on the same
		/// objects would list each batch twice.
		/// </summary>
		private static void DistributeChargen(IEnumerable<AbfPalettePosItem> palPositionen, IEnumerable<AbfPalettePosChargenItem> chargen)
		{
			foreach (var palPos in palPositionen)
			{
				palPos.Chargen.AddRange(chargen.Where(b =>
					b.Versandeinheit == palPos.Versandeinheit &&
					b.Belegjahr == palPos.Belegjahr &&
					b.StID == palPos.StID &&
					b.BelID == palPos.BelID &&
					b.BelPosID == palPos.BelPosID &&
					b.BelPosStID == palPos.BelPosStID));
			}
		}

		/// <summary>
		/// Same matching as for batches, on the same six key fields, but for serial number rows.
		/// </summary>
		private static void DistributeSeriennummern(IEnumerable<AbfPalettePosItem> palPositionen, IEnumerable<AbfPalettePosSerienNrItem> serienNrn)
		{
			foreach (var palPos in palPositionen)
			{
				palPos.Seriennummern.AddRange(serienNrn.Where(b =>
					b.Versandeinheit == palPos.Versandeinheit &&
					b.Belegjahr == palPos.Belegjahr &&
					b.StID == palPos.StID &&
					b.BelID == palPos.BelID &&
					b.BelPosID == palPos.BelPosID &&
					b.BelPosStID == palPos.BelPosStID));
			}
		}

		/// <summary>
		/// Load carriers belong to the pallet as a whole, so StID is not part of the match; only
		/// Versandeinheit, year and the three document keys are compared. The carrier type spells
		/// its year property BelegJahr.
		/// </summary>
		private static void DistributeLadungdstrager(IEnumerable<AbfPaletteItem> paletten, IEnumerable<AbfPaletteLadungstraegerItem> lts)
		{
			foreach (var pal in paletten)
			{
				pal.LadungstraegerCol.AddRange(lts.Where(b =>
					b.Versandeinheit == pal.Versandeinheit &&
					b.BelegJahr == pal.Belegjahr &&
					b.BelID == pal.BelID &&
					b.BelPosID == pal.BelPosID &&
					b.BelPosStID == pal.BelPosStID));
			}
		}

		/// <summary>
		/// Walks down the ReferenzStID chain. Every position whose ReferenzStID equals this
		/// position's StID becomes its child, and the walk then recurses into that child. Example:
		/// StID 1 (no reference), StID 2 (ref 1) and StID 3 (ref 2) give 1 → 2 → 3. Each of the
		/// three gets the pallet of StID 1 as ParentPalette.
		/// </summary>
		private static void DistributeSubPositionen(AbfPalettePosItem palPos, IEnumerable<AbfPalettePosItem> positionen)
		{
			foreach (var subPal in positionen.Where(b =>
				b.Versandeinheit == palPos.Versandeinheit &&
				b.Belegjahr == palPos.Belegjahr &&
				b.BelID == palPos.BelID &&
				b.BelPosID == palPos.BelPosID &&
				b.BelPosStID == palPos.BelPosStID &&
				b.ReferenzStID == palPos.StID))
			{
				// Copies the top-level pallet down to the child. This needs palPos.ParentPalette
				// to be set before the call, which DistributePositionen does.
				subPal.ParentPalette = palPos.ParentPalette;
				palPos.SubPositionen.Add(subPal);
				DistributeSubPositionen(subPal, positionen);
			}
		}

		/// <summary>
		/// Attaches only root positions directly to a pallet, meaning those whose ReferenzStID is
		/// null or 0. DistributeSubPositionen then hangs the deeper positions under them.
		/// </summary>
		private static void DistributePositionen(IEnumerable<AbfPaletteItem> paletten, IEnumerable<AbfPalettePosItem> positionen)
		{
			foreach (var pal in paletten)
			{
				foreach (var palPos in positionen.Where(p =>
						p.Versandeinheit == pal.Versandeinheit &&
						p.Belegjahr == pal.Belegjahr &&
						p.BelID == pal.BelID &&
						p.BelPosID == pal.BelPosID &&
						p.BelPosStID == pal.BelPosStID &&
						p.ReferenzStID.GetValueOrDefault() == 0))
				{
					palPos.ParentPalette = pal;
					pal.Positionen.Add(palPos);
					DistributeSubPositionen(palPos, positionen);
				}
			}
		}

		#endregion

		#region zugriff auf wince und garritix dapper und lokal

		/// <summary>
		/// Each loader reads every row of the document for the given Mandant in one query, across
		/// all lines and parts; the split by BelPosID and BelPosStID happens later in memory. The
		/// readuncommitted hint reads without waiting for locks, so rows that are not yet committed
		/// can show up.
		/// </summary>
		private static IEnumerable<AbfPaletteLadungstraegerItem> GetLadungstraeger(Mandant man, int belId, bool vk)
		{
			// The same flag picks the VK or EK table family in every query of this class.
			var vkek = vk ? "VK" : "EK";
			var query =
			$@"select * from aba{vkek}PalettenLadungstraeger with (readuncommitted) where Mandant=@Mandant and BelId=@belId";
			var param = new
			{
				Mandant = man.Id,
				belId
			};

			return man.MainDevice.Query<AbfPaletteLadungstraegerItem>(query, param);
		}

		private static IEnumerable<AbfPalettePosItem> GetPositionen(Mandant man, int belId, bool vk)
		{
			var vkek = vk ? "VK" : "EK";
			var query =
			$@"select * from aba{vkek}PalettenPos with (readuncommitted) where Mandant=@Mandant and BelId=@belId";
			var param = new
			{
				Mandant = man.Id,
				belId
			};

			return man.MainDevice.Query<AbfPalettePosItem>(query, param);
		}

		private static IEnumerable<AbfPalettePosChargenItem> GetChargen(Mandant man, int belId, bool vk)
		{
			var vkek = vk ? "VK" : "EK";
			var query =
			$@"select * from aba{vkek}PalettenPosChargen with (readuncommitted) where Mandant=@Mandant and BelId=@belId";
			var param = new
			{
				Mandant = man.Id,
				belId
			};

			return man.MainDevice.Query<AbfPalettePosChargenItem>(query, param);
		}

		private static IEnumerable<AbfPalettePosSerienNrItem> GetSerienNrn(Mandant man, int belId, bool vk)
		{
			var vkek = vk ? "VK" : "EK";
			var query =
			$@"select * from aba{vkek}PalettenPosSerienNr with (readuncommitted) where Mandant=@Mandant and BelId=@belId";
			var param = new
			{
				Mandant = man.Id,
				belId
			};

			return man.MainDevice.Query<AbfPalettePosSerienNrItem>(query, param);
		}

		/// <summary>
		/// Runs five queries and returns the pallets with all their children attached. A belId of 0
		/// returns an empty list without touching the database, which covers documents with no
		/// handle or no reference document.
		/// </summary>
		private static IEnumerable<AbfPaletteItem> Get(Mandant man, int belId, bool vk)
		{
			if (belId == 0)
				return new List<AbfPaletteItem>();

			var vkek = vk ? "VK" : "EK";
			var query =
			$@"select * from aba{vkek}Paletten with (readuncommitted) where Mandant=@Mandant and BelId=@belId";
			var param = new
			{
				Mandant = man.Id,
				belId
			};

			var paletten = man.MainDevice.Query<AbfPaletteItem>(query, param);
			// Marks the freshly read pallets as unchanged, so only later edits count as
			// modifications.
			paletten.ForEach(b => b.EntityStatus = EntityStatus.Unchanged);

			var lts = GetLadungstraeger(man, belId, vk);
			var positionen = GetPositionen(man, belId, vk);
			var chargen = GetChargen(man, belId, vk);
			var serienNrn = GetSerienNrn(man, belId, vk);

			// Batches and serials are attached to the position objects, and positions and carriers
			// to the pallets. Each helper only links objects that already exist, so all four lists
			// must be fully read first.
			DistributeChargen(positionen, chargen);
			DistributeSeriennummern(positionen, serienNrn);
			DistributePositionen(paletten, positionen);
			DistributeLadungdstrager(paletten, lts);

			return paletten;
		}
		/// <summary>
		/// For each BOM part, nested parts of reference type are handled first. The part then gets
		/// the pallets whose BelPosID is the parent line's handle and whose BelPosStID is the
		/// part's own handle.
		/// </summary>
		private static void DistributePaletten(IEnumerable<AbfPaletteItem> paletten, BelegStuecklisteCollection stckCol)
		{
			foreach (var stck in stckCol)
			{
				if (stck.Stuecklistentyp == Stuecklistentyp.StuecklistenreferenzBestandteile)
					DistributePaletten(paletten, stck.Stuecklisten);

				var col = new PaletteItemCollection();
				col.AddRange(paletten.Where(p => p.BelPosID == stck.Parent.Handle && p.BelPosStID == stck.Handle));
				stck.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollection"] = col;
				// Stores a separate clone as the load-time snapshot. Later edits go to the working
				// collection, and Upsert compares the two to find what changed.
				stck.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollectionLoaded"] = col.Clone();
			}
		}

		/// <summary>
		/// Splits by level: BelPosID 0 goes to the document, BelPosStID 0 under a line's handle
		/// goes to that line, and the rest go to the BOM parts. This overload always sets both keys
		/// on the document. Lines missing from beleg.Positionen get nothing here.
		/// </summary>
		private static void DistributePaletten(IEnumerable<AbfPaletteItem> paletten, Beleg beleg)
		{
			var col = new PaletteItemCollection();
			col.AddRange(paletten.Where(p => p.BelPosID == 0));
			beleg.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"] = col;
			beleg.GarritixProperties.ObjectValues["belnetorPaletteItemCollectionLoaded"] = col.Clone();

			foreach (var pos in beleg.Positionen)
			{
				var posPaletten = paletten.Where(p => p.BelPosID == pos.Handle);
				var col2 = new PaletteItemCollection();
				col2.AddRange(posPaletten.Where(p => p.BelPosStID == 0));
				pos.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollection"] = col2;
				pos.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollectionLoaded"] = col2.Clone();

				if (pos.Stuecklistentyp == Stuecklistentyp.StuecklistenreferenzBestandteile)
					DistributePaletten(paletten, pos.Stueckliste);
			}
		}

		/// <summary>
		/// With no snapshot, an empty collection is returned. Upsert then sees no stored rows at
		/// this level and only inserts, never deletes.
		/// </summary>
		private static PaletteItemCollection GetPalettenLoaded(Beleg beleg)
		{
			if (beleg.GarritixProperties.ExistParameter("belnetorPaletteItemCollectionLoaded"))
				return (PaletteItemCollection)beleg.GarritixProperties.ObjectValues["belnetorPaletteItemCollectionLoaded"];
			else
				return new PaletteItemCollection();
		}

		private static PaletteItemCollection GetPalettenLoaded(BelegPosition belPos)
		{
			if (belPos.GARRITIXProperties.ExistParameter("belnetorPaletteItemCollectionLoaded"))
				return (PaletteItemCollection)belPos.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollectionLoaded"];
			else
				return new PaletteItemCollection();
		}

		private static PaletteItemCollection GetPalettenLoaded(BelegStueckliste stck)
		{
			if (stck.GARRITIXProperties.ExistParameter("belnetorPaletteItemCollectionLoaded"))
				return (PaletteItemCollection)stck.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollectionLoaded"];
			else
				return new PaletteItemCollection();
		}

		/// <summary>
		/// Get's Paletten from Referenz
		/// - Wenn Referenzbeleg != 0 dann preferiere PaletteItems aus dem Referenzbeleg	
		/// </summary>
		public static IEnumerable<PaletteItem> GetPalettenFromReferenz(Mandant man, Beleg beleg)
		{
			// don't know if this scenario is ever given, but anyway it's here to speed up things
			if (beleg.GarritixProperties.ExistParameter("belnetorPaletteItemCollectionReferenzBeleg"))
				return (IEnumerable<PaletteItem>)beleg.GarritixProperties.ObjectValues["belnetorPaletteItemCollectionReferenzBeleg"];

			// get's paletten given by the Reference-Beleg
			var referenzPaletten = Get(man, beleg.HandleReferenzbeleg, beleg.Erfassungsart == Erfassungsart.VK);

			// set instance variable to speed up things in some circumstances 
			// especially when the BelPosition will be copied - so we have not to load the whole data again and again
			// set to referenzPaletten even if referenzPaletten is empty (should be possible?)
			beleg.GarritixProperties.ObjectValues["belnetorPaletteItemCollectionReferenzBeleg"] = referenzPaletten;

			// Returns the value from the cache slot rather than the local variable, so every
			// caller gets the same object instance.
			return (IEnumerable<PaletteItem>)beleg.GarritixProperties.ObjectValues["belnetorPaletteItemCollectionReferenzBeleg"];
		}

		/// <summary>
		/// Get's Paletten from Referenz
		/// - Wenn Referenzbeleg != 0 dann preferiere PaletteItems aus dem Referenzbeleg	
		/// </summary>
		public static IEnumerable<PaletteItem> GetPalettenFromReferenz(Mandant man, BelegPosition belPos)
		{
			var referenzPaletten = GetPalettenFromReferenz(man, belPos.Parent);
			// Filters the reference document's pallets by the referenced line's handle without
			// filtering BelPosStID, so pallets of that line's BOM parts are included too. The
			// Where is lazy and runs again on each enumeration.
			var filteredReferenzPaletten = referenzPaletten.Where(p => ((AbfPaletteItem)p).BelPosID == belPos.HandleReferenz);

			return filteredReferenzPaletten;
		}

		/// <summary>
		/// On first access this loads the whole document once and fills every line and part. Later
		/// calls for the document, a line or a part are then answered from the cache.
		/// </summary>
		public static PaletteItemCollection GetPaletten(Mandant man, Beleg beleg)
		{
			// get paletten from beleg
			if (beleg.GarritixProperties.ExistParameter("belnetorPaletteItemCollection"))
				return (PaletteItemCollection)beleg.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"];

			var paletten = Get(man, beleg.Handle, beleg.Erfassungsart == Erfassungsart.VK);

			DistributePaletten(paletten, beleg);

			// mark collection as initialized (as we got the full set of belegposition during ParameterChangeCheckFct in GarritixToWawi)
			beleg.GarritixProperties.ShortValues["belnetorPaletteItemCollectionInitialized"] = -1;

			// no paletten data found
			if (!beleg.GarritixProperties.ExistParameter("belnetorPaletteItemCollection"))
				beleg.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"] = new PaletteItemCollection();

			return (PaletteItemCollection)beleg.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"];
		}

		/// <summary>
		/// A line without a cached collection triggers a document load. If the document was already
		/// loaded, that call returns at once, so a line added after the load gets a new empty
		/// collection instead of database rows.
		/// </summary>
		public static PaletteItemCollection GetPaletten(Mandant man, BelegPosition belPos)
		{
			// get paletten from BelPos
			if (belPos.GARRITIXProperties.ExistParameter("belnetorPaletteItemCollection"))
				return (PaletteItemCollection)belPos.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollection"];

			// get paletten from documet (wrong member, it's a hack/crap)
			GetPaletten(man, belPos.Parent);

			// no paletten data found
			if (!belPos.GARRITIXProperties.ExistParameter("belnetorPaletteItemCollection"))
				belPos.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollection"] = new PaletteItemCollection();

			return (PaletteItemCollection)belPos.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollection"];
		}

		/// <summary>
		/// A part reaches its document through stck.Parent.Parent, which is the same path Upsert
		/// uses to get the part's BelID.
		/// </summary>
		public static PaletteItemCollection GetPaletten(Mandant man, BelegStueckliste stck)
		{
			// get paletten from stck
			if (stck.GARRITIXProperties.ExistParameter("belnetorPaletteItemCollection"))
				return (PaletteItemCollection)stck.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollection"];

			// get paletten from documet (wrong member, it's a hack/crap)
			GetPaletten(man, stck.Parent.Parent);

			// no paletten data found
			if (!stck.GARRITIXProperties.ExistParameter("belnetorPaletteItemCollection"))
				stck.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollection"] = new PaletteItemCollection();

			return (PaletteItemCollection)stck.GARRITIXProperties.ObjectValues["belnetorPaletteItemCollection"];
		}

		/// <summary>
		/// Creates one manager per document on first use, with a default BehaviorConfig and the
		/// employee number of the document's Bearbeiter, and reuses it afterwards. The as cast
		/// yields null if the slot holds another type, which is why callers check for null.
		/// </summary>
		public static PalettenManager GetPalettenManager(Mandant man, Beleg beleg)
		{
			if (!beleg.GarritixProperties.ExistParameter("belnetorPalettenManagerNew"))
				beleg.GarritixProperties.ObjectValues["belnetorPalettenManagerNew"] =
					new PalettenManager(man, new BehaviorConfig(), man.GetMitarbeiternummer(beleg.Bearbeiter));

			return beleg.GarritixProperties.ObjectValues["belnetorPalettenManagerNew"] as PalettenManager;
		}

		/// <summary>
		/// Adds or replaces PalettenManager instance
		/// </summary>
		public static void SetPalettenManager(Beleg beleg, PalettenManager palMgr)
		{
			// The exception carries "PalettenManager" as its parameter name.
			if (palMgr == null)
				throw new ArgumentNullException("PalettenManager");

			beleg.GarritixProperties.ObjectValues["belnetorPalettenManagerNew"] = palMgr;
		}

		#endregion

		#region UPSERT

		/// <summary>
		/// Replace rule for the document level: when the working collection differs from the
		/// snapshot, all stored document-level rows are deleted (only if the snapshot had any) and
		/// the working rows are inserted (only if there are any). Example: snapshot has 2 pallets
		/// and working has 1, giving one delete and one insert. Snapshot empty and working 1 gives
		/// an insert only. If the two are identical, no command is issued. Because GetPaletten
		/// loads the data when needed, a document that was never edited yields identical
		/// collections.
		/// </summary>
		private static void PreparePalettenUpsert(Mandant man, Beleg beleg, bool vk,
			PalettenParametersContainer container,
			List<CommandDefinition> deleteCommandDefinitions)
		{
			// Prepare Paletten
			var paletten = GetPaletten(man, beleg);
			var palettenLoaded = GetPalettenLoaded(beleg);

			if (!paletten.IsIdentical(palettenLoaded))
			{
				if (palettenLoaded.Any())
					deleteCommandDefinitions.Add(GetDeleteBelegPalettenCommandDef(man, beleg.Handle, 0, null, vk));

				if (paletten.Any())
					container.AddContainer(GetPalettenParametersContainer(paletten, beleg.Handle, 0, 0, vk));
			}

			// Prepare PalettenPositionen
			PreparePalettenUpsert(man, beleg.Positionen, vk, container, deleteCommandDefinitions);
		}

		/// <summary>
		/// Same replace rule per line. Passing 0 for the part deletes only the line's own rows, so
		/// the rows of its BOM parts under the same BelPosID stay.
		/// </summary>
		private static void PreparePalettenUpsert(Mandant man, BelegPositionCollection positionen, bool vk,
			PalettenParametersContainer container,
			List<CommandDefinition> deleteCommandDefinitions)
		{
			// Each line is compared and replaced on its own, so an unchanged line produces no
			// commands even when its neighbours change.
			foreach (var pos in positionen)
			{
				var paletten = GetPaletten(man, pos);
				var palettenLoaded = GetPalettenLoaded(pos);

				if (!paletten.IsIdentical(palettenLoaded))
				{
					if (palettenLoaded.Any())
						deleteCommandDefinitions.Add(GetDeleteBelegPalettenCommandDef(man, pos.Parent.Handle, pos.Handle, 0, vk));

					if (paletten.Any())
						container.AddContainer(GetPalettenParametersContainer(paletten, pos.Parent.Handle, pos.Handle, 0, vk));
				}

				if (pos.Stuecklistentyp == Stuecklistentyp.StuecklistenreferenzBestandteile)
					PreparePalettenUpsert(man, pos.Stueckliste, vk, container, deleteCommandDefinitions);
			}
		}

		/// <summary>
		/// Parts are keyed by document, parent line and their own handle. Nested parts of reference
		/// type are handled by recursion.
		/// </summary>
		private static void PreparePalettenUpsert(Mandant man, BelegStuecklisteCollection stuecklisten, bool vk,
			PalettenParametersContainer container,
			List<CommandDefinition> deleteCommandDefinitions)
		{
			foreach (var stck in stuecklisten)
			{
				var paletten = GetPaletten(man, stck);
				var palettenLoaded = GetPalettenLoaded(stck);

				if (!paletten.IsIdentical(palettenLoaded))
				{
					if (palettenLoaded.Any())
						deleteCommandDefinitions.Add(GetDeleteBelegPalettenCommandDef(man, stck.Parent.Parent.Handle, stck.Parent.Handle, stck.Handle, vk));

					if (paletten.Any())
						container.AddContainer(GetPalettenParametersContainer(paletten, stck.Parent.Parent.Handle, stck.Parent.Handle, stck.Handle, vk));
				}

				if (stck.Stuecklistentyp == Stuecklistentyp.StuecklistenreferenzBestandteile)
					PreparePalettenUpsert(man, stck.Stuecklisten, vk, container, deleteCommandDefinitions);
			}
		}

		/// <summary>
		/// Persists every change in three phases. First it prepares the insert SQL and all delete
		/// and insert commands outside any transaction; this phase can still read from the database
		/// through GetPaletten. Then it opens a transaction and runs all deletes before all
		/// inserts, so new rows of a replaced level are not removed again. Finally it commits. The
		/// snapshots are not refreshed here, so a second call on the same objects issues the same
		/// deletes and inserts again.
		/// </summary>
		public static void Upsert(Mandant man, Beleg beleg)
		{
			var vk = beleg.Erfassungsart == Erfassungsart.VK;
			var vkek = vk ? "VK" : "EK";
			var dbTransaction = false;

			try
			{
				// Paletten behavior
				//
				// beleg - Positionen - DELETED
				// - BelID = beleg.Handle, BelPosID = belegPos.Handle, BelPosStID = 0
				//
				// beleg - Also den generellen Info für bisher nicht positionierte Paletten
				// - BelID = beleg.Handle, BelPosID = 0, BelPosStID = 0
				//
				// beleg - Positionen
				// - BelID = beleg.Handle, BelPosID = belegPos.Handle, BelPosStID = 0
				//
				// beleg - Stueckliste
				// - BelID = beleg.Handle, BelPosID = belegPos.Handle, BelPosStID = belegStck.Handle

				var belPaletteInserteSql = SqlBuilder.GetSqlInsertString<PaletteItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
					$@"aba{vkek}Paletten",
					$@"BelId,BelPosId{(vk ? @",BelPosStId" : "")}",
					$@"RFID,Timestamp");

				var palLtInsertSql = SqlBuilder.GetSqlInsertString<LadungstraegerItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
					$@"aba{vkek}PalettenLadungstraeger",
					$@"BelId,BelPosId{(vk ? @",BelPosStId" : "")},Versandeinheit,BelegJahr,AnzahlFaktor,Berechnungsart",
					$@"Aktiv,Timestamp");

				var palPosInsertSql = SqlBuilder.GetSqlInsertString<PalettePosItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
					$@"aba{vkek}PalettenPos",
					$@"BelId,BelPosId{(vk ? @",BelPosStId" : "")}",
					$@"Timestamp");

				var palPosChargenInsertSql = SqlBuilder.GetSqlInsertString<PalettePosChargeItemBase>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
					$@"aba{vkek}PalettenPosChargen",
					$@"BelId,BelPosId{(vk ? @",BelPosStId" : "")}",
					$@"AnzeigeIndex,Timestamp");

				var palPosSerienInsertSql = SqlBuilder.GetSqlInsertString<PalettePosSerienNummerItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
					$@"aba{vkek}PalettenPosSerienNr",
					$@"BelId,BelPosId{(vk ? @",BelPosStId" : "")}",
					$@"Timestamp");

				// CommandDefinitions
				var deleteCommandDefinitions = new List<CommandDefinition>();
				// Collects the row parameter lists for all five tables from every level. Each list
				// is later passed to one insert command.
				var parametersContainer = new PalettenParametersContainer();

				// remove deleted belegpositions from paletten structure
				foreach (var pos in beleg.PositionenDeleted)
					deleteCommandDefinitions.Add(GetDeleteBelegPalettenCommandDef(man, beleg.Handle, pos.Handle, 0, vk));

				// prepare insert and/or delete paletten
				PreparePalettenUpsert(man, beleg, vk, parametersContainer, deleteCommandDefinitions);

				// Insert Paletten
				var insertCommandDefinitions = new List<CommandDefinition>();
				// An insert is queued only for tables that have rows. Given an enumerable of
				// parameter objects, Dapper runs the command once per element.
				if (parametersContainer.Paletten.Count > 0)
					insertCommandDefinitions.Add(new CommandDefinition(belPaletteInserteSql, parametersContainer.Paletten, man.MainDevice.RealTransaction()));

				if (parametersContainer.PalettenLadungstraeger.Count > 0)
					insertCommandDefinitions.Add(new CommandDefinition(palLtInsertSql, parametersContainer.PalettenLadungstraeger, man.MainDevice.RealTransaction()));

				if (parametersContainer.PalPositionen.Count > 0)
					insertCommandDefinitions.Add(new CommandDefinition(palPosInsertSql, parametersContainer.PalPositionen, man.MainDevice.RealTransaction()));

				if (parametersContainer.PalPositionenChargen.Count > 0)
					insertCommandDefinitions.Add(new CommandDefinition(palPosChargenInsertSql, parametersContainer.PalPositionenChargen, man.MainDevice.RealTransaction()));

				if (parametersContainer.PalPositionenSerien.Count > 0)
					insertCommandDefinitions.Add(new CommandDefinition(palPosSerienInsertSql, parametersContainer.PalPositionenSerien, man.MainDevice.RealTransaction()));

				// The transaction starts only after all reads and preparation are done, which
				// keeps it as short as the writes themselves.
				man.MainDevice.GenericConnection.BeginTransaction();

				dbTransaction = true;

				// Each command is rebuilt with the transaction that exists now, because the stored
				// definitions captured whatever RealTransaction returned before BeginTransaction
				// was called.
				deleteCommandDefinitions.ForEach(b => man.MainDevice.RealConnection().Execute(new CommandDefinition(b.CommandText, b.Parameters, man.MainDevice.RealTransaction(), b.CommandTimeout, b.CommandType, b.Flags)));
				insertCommandDefinitions.ForEach(b => man.MainDevice.RealConnection().Execute(new CommandDefinition(b.CommandText, b.Parameters, man.MainDevice.RealTransaction(), b.CommandTimeout, b.CommandType, b.Flags)));

				if (dbTransaction)
					man.MainDevice.GenericConnection.CommitTransaction();
				// Clearing the flag after the commit keeps the finally block from rolling back a
				// committed transaction. Any exception thrown by an Execute or by the commit
				// leaves the flag true and leads to a rollback.
				dbTransaction = false;
			}
			catch
			{
				throw;
			}
			finally
			{
				if (dbTransaction)
					man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}

		/// <summary>
		/// Builds one batch of five deletes that share a single where clause. Child tables are
		/// listed before the pallet table. A null belPosId deletes the whole document, and
		/// BelPosStId is only filtered for VK with a non-null value. Example: (10, 5, 0, vk) gives
		/// BelId = 10 and BelPosID = 5 and BelPosStId = 0. The same call for EK gives BelId = 10
		/// and BelPosID = 5.
		/// </summary>
		private static CommandDefinition GetDeleteBelegPalettenCommandDef(Mandant man, int belId, int? belPosId, int? belPosStId, bool vk)
		{
			var vkek = vk ? "VK" : "EK";
			var whereClause = $"Mandant = @Mandant and BelId = @belId";

			if (belPosId.HasValue)
				whereClause += $" and BelPosID = @belPosId";

			if (vk && belPosStId.HasValue)
				whereClause += $" and BelPosStId = @belPosStId";

			var sql = $@"delete from aba{vkek}PalettenLadungstraeger where {whereClause};";
			sql += $@" delete from aba{vkek}PalettenPosSerienNr where {whereClause};";
			sql += $@" delete from aba{vkek}PalettenPosChargen where {whereClause};";
			sql += $@" delete from aba{vkek}PalettenPos where {whereClause};";
			sql += $@" delete from aba{vkek}Paletten where {whereClause};";
			var param = new { Mandant = man.Id, belId, belPosId, belPosStId };

			return new CommandDefinition(sql, param, man.MainDevice.RealTransaction());
		}

		/// <summary>
		/// Provides the key column values that FromPaletten attaches to every row it creates, so
		/// the rows land at the right level. BelPosStId is added only for VK, in line with the
		/// insert column lists in Upsert.
		/// </summary>
		private static PalettenParametersContainer GetPalettenParametersContainer(PaletteItemCollection paletten, int belId, int belPosId, int belPosStId, bool vk)
		{
			var addProps = new Dictionary<string, object>() {
				{ "BelId", belId },
				{ "BelPosId", belPosId }
			};

			if (vk)
				addProps.Add("BelPosStId", belPosStId);

			var pc = PalettenParametersContainer.FromPaletten(paletten, addProps);
			return pc;
		}

		#endregion

		#region DELETE

		/// <summary>
		/// Removes every pallet row of the document right away with one batch, children first. The
		/// cached collections of the document are not touched, so they can still hold data that is
		/// no longer stored.
		/// </summary>
		public static void Delete(Mandant man, int belId, bool vk)
		{
			var vkek = vk ? "VK" : "EK";
			var sql = $@"delete from aba{vkek}PalettenLadungstraeger where Mandant=@Mandant and BelId = @belId;";
			sql += $@" delete from aba{vkek}PalettenPosSerienNr where Mandant=@Mandant and BelId = @belId;";
			sql += $@" delete from aba{vkek}PalettenPosChargen where Mandant=@Mandant and BelId = @belId;";
			sql += $@" delete from aba{vkek}PalettenPos where Mandant=@Mandant and BelId = @belId;";
			sql += $@" delete from aba{vkek}Paletten where Mandant=@Mandant and BelId = @belId;";

			var parameters = new { Mandant = man.Id, belId };

			man.MainDevice.Execute(sql, parameters);
		}

		/// <summary>
		/// An empty list returns before any SQL is sent, so Dapper never has to expand an empty in
		/// list. The filter uses only the line IDs and Mandant, with no BelId condition, so it
		/// matches those IDs in every document of the Mandant.
		/// </summary>
		public static void Delete(Mandant man, IEnumerable<int> belPosIds, bool vk)
		{
			if (!belPosIds.Any())
				return;

			var vkek = vk ? "VK" : "EK";
			var sql = $@"delete from aba{vkek}PalettenLadungstraeger where Mandant=@Mandant and belposId in @belPosIds;";
			sql += $@" delete from aba{vkek}PalettenPosSerienNr where Mandant=@Mandant and belposId in @belPosIds;";
			sql += $@" delete from aba{vkek}PalettenPosChargen where Mandant=@Mandant and belposId in @belPosIds;";
			sql += $@" delete from aba{vkek}PalettenPos where Mandant=@Mandant and belposId in @belPosIds;";
			sql += $@" delete from aba{vkek}Paletten where Mandant=@Mandant and belposId in @belPosIds;";

			var parameters = new { Mandant = man.Id, belPosIds };

			man.MainDevice.Execute(sql, parameters);
		}

		#endregion

		#region modification (maintenance in paletten container)

		public static void AddPalette(Mandant man, PaletteItem palette, Beleg beleg)
		{
			// At document level the pallet is merged into the existing entry with the same
			// CollectionKey. The line and part overloads merge through the collection instead.
			var col = GetPaletten(man, beleg);
			col[palette.CollectionKey].Merge(palette);
		}

		public static void AddPalette(Mandant man, PaletteItem palette, BelegPosition belPos)
		{
			var col = GetPaletten(man, belPos);
			col.Merge(palette, true);
		}

		public static void AddPalette(Mandant man, PaletteItem palette, BelegStueckliste stck)
		{
			var col = GetPaletten(man, stck);
			col.Merge(palette, true);
		}

		/// <summary>
		/// Only edits the line's working collection. The removal reaches the database at the next
		/// Upsert, when the collection no longer matches its snapshot.
		/// </summary>
		public static void RemovePalette(Mandant man, long versandeinheit, short belegJahr, BelegPosition belPos)
		{
			// remove paletteItem process
			var col = GetPaletten(man, belPos);
			col.Extract(versandeinheit, belegJahr);
		}

		#endregion

		#region report, calculate gewichte and export

		/// <summary>
		/// Depth first: nested reference parts are merged before the part itself, and each part is
		/// cloned before merging so the cached collections stay unchanged.
		/// </summary>
		private static void FillPalettenFullStructure(Mandant man, BelegStuecklisteCollection belegStuecklisten, PaletteItemCollection paletten)
		{
			foreach (var stck in belegStuecklisten)
			{
				if (stck.Stuecklistentyp == Stuecklistentyp.StuecklistenreferenzBestandteile)
					FillPalettenFullStructure(man, stck.Stuecklisten, paletten);

				paletten.Merge(GetPaletten(man, stck).Clone(), true);
			}
		}

		/// <summary>
		/// Returns one flat collection of the pallets from the document, every line and every BOM
		/// part. It is built from clones, so changes to the result do not reach the cached working
		/// collections.
		/// </summary>
		public static PaletteItemCollection GetPalettenFullStructure(Mandant man, Beleg beleg)
		{
			var result = GetPaletten(man, beleg).Clone();

			foreach (var pos in beleg.Positionen)
			{
				var posPalettens = GetPaletten(man, pos).Clone();
				result.Merge(posPalettens, true);

				if (pos.Stuecklistentyp == Stuecklistentyp.StuecklistenreferenzBestandteile)
					FillPalettenFullStructure(man, pos.Stueckliste, result);
			}

			return result;
		}

		/// <summary>
		/// Fills the weight and pallet-count user fields of one line, and only fields that exist on
		/// it. Only article and BOM header lines are handled, and a mode other than the two below
		/// leaves the line unchanged.
		/// </summary>
		private static void CalculateGewichte(Mandant man, BelegPosition pos, KalkulationGewichte calcMode)
		{
			// vk mit gewichten
			if (pos.Positionstyp != Positionstyp.Artikel &&
				pos.Positionstyp != Positionstyp.Stuecklistenheader)
				return;

			// This mode derives the values from the line's base quantity and the article's packing
			// data, not from assigned pallets.
			if (calcMode == KalkulationGewichte.BruparMengenErgebnisbasis)
			{
				var artikelItem = pos.ArtikelItem(man);
				var gweCalc = new PalettenGewichtCalculator(pos.UmrechnungsfaktorLagerME, pos.UmrechnungsfaktorHandelME, pos.VKUmrechnungsfaktorVerpackungsME, pos.ArtikelVariant(man));
				var palCalc = new PalMengenCalculator(artikelItem);
				var gewichte = gweCalc.GetGewicht(palCalc.MengeartHandelseinheit, pos.MengeBasis);
				var anzPal = palCalc.GetAnzahlPalettenRounded(pos.MengeBasis);
				var anzPalDez = Mathematic.Round(palCalc.GetAnzahlPaletten(pos.MengeBasis));

				if (pos.UserProperties.Contains("USER_Bruttogewicht"))
					pos.UserProperties["USER_Bruttogewicht"].Value = Mathematic.Round(gewichte.Brutto);

				if (pos.UserProperties.Contains("USER_Nettogewicht"))
					pos.UserProperties["USER_Nettogewicht"].Value = Mathematic.Round(gewichte.Netto);

				if (pos.UserProperties.Contains("USER_AnzahlVersandeinheiten"))
					pos.UserProperties["USER_AnzahlVersandeinheiten"].Value = anzPal;

				if (pos.UserProperties.Contains("USER_AnzahlVersandeinheitenDezimal"))
				{
					// When the article forbids mixed pallets (mode 0), the decimal field gets the
					// whole-number pallet count instead of the fractional one.
					if (artikelItem.UserDefinedFields.Contains("USER_MischPaletteErlaubtModus") &&
						ConversionHelper.ToInt16(artikelItem.UserDefinedFields["USER_MischPaletteErlaubtModus"].Value) == 0)
						pos.UserProperties["USER_AnzahlVersandeinheitenDezimal"].Value = Mathematic.Round(ConversionHelper.ToDecimal(anzPal));
					else
						pos.UserProperties["USER_AnzahlVersandeinheitenDezimal"].Value = Mathematic.Round(anzPalDez);
				}

				// Ladungsträger werden basierend vom Artikel / Auspraegung ermittelt
				var ladungstrr = PaletteLadungstraegerData.GetStamm4Artikel(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
					man.Id,
					pos.Artikelnummer,
					pos.AuspraegungsHandle);

				// Ladungsträger answerten ohne Auspräfung
				if (!ladungstrr.Any())
					ladungstrr = PaletteLadungstraegerData.GetStamm4Artikel(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
						man.Id,
						pos.Artikelnummer,
						0);

				// Gewicht Ladungsträger ist Pro Position. Zukünftig könnte auch eine Mischung auf einer Position sein, so das die
				// die Mengen analog auf die Paletten verteilt werden müssen, was dann bedeutet, dass gewichte ebenfalls verteilt werden.
				// Das kann aber erst in - FillPalettenFullStructure(man, pos.Stueckliste, result); passieren, da erst da die Paletten pro Position verfügbar sind.
				pos.GARRITIXProperties.DecimalValues["belnetorGewichLT"] = Mathematic.Round(ladungstrr.Sum(b => b.Gewicht.GetValueOrDefault())) * anzPalDez;
			}

			// This mode takes its values from the pallets assigned to the line itself; pallets of
			// its BOM parts are not counted. Each field is first reset to 0, so a line without
			// pallets ends up with zeros.
			if (calcMode == KalkulationGewichte.Palettenmanagement)
			{
				var pals = GetPaletten(man, pos);

				if (pos.UserProperties.Contains("USER_Bruttogewicht"))
					pos.UserProperties["USER_Bruttogewicht"].Value = Mathematic.Round(ConversionHelper.ToDecimal(0));

				if (pos.UserProperties.Contains("USER_Nettogewicht"))
					pos.UserProperties["USER_Nettogewicht"].Value = Mathematic.Round(ConversionHelper.ToDecimal(0));

				if (pos.UserProperties.Contains("USER_AnzahlVersandeinheiten"))
					pos.UserProperties["USER_AnzahlVersandeinheiten"].Value = pals.Count();

				if (pos.UserProperties.Contains("USER_AnzahlVersandeinheitenDezimal"))
					pos.UserProperties["USER_AnzahlVersandeinheitenDezimal"].Value = Mathematic.Round(ConversionHelper.ToDecimal(pals.Count()));

				if (!pals.Any())
					return;

				// Only root positions of each pallet are summed (SubPositionen are not), and only
				// those with the same article number and variant as the line.
				var packstueckPositionen = pals
					.SelectMany(p => p.Positionen)
					.Where(pp => pp.Artikelnummer == pos.Artikelnummer && pp.AuspraegungID == pos.AuspraegungsHandle);

				if (pos.UserProperties.Contains("USER_Bruttogewicht"))
					pos.UserProperties["USER_Bruttogewicht"].Value = Mathematic.Round(packstueckPositionen.Sum(p => p.Bruttogewicht).GetValueOrDefault());

				if (pos.UserProperties.Contains("USER_Nettogewicht"))
					pos.UserProperties["USER_Nettogewicht"].Value = Mathematic.Round(packstueckPositionen.Sum(p => p.Nettogewicht).GetValueOrDefault());
			}
		}

		/// <summary>
		/// Computes the line values first and then sums them into the document. The document-level
		/// sums read each field straight from every line, so each line must have the user field
		/// whenever the document has it. Afterwards the carrier weight is added to the gross weight
		/// only.
		/// </summary>
		public static void CalculateGewichte(Mandant man, Beleg beleg)
		{
			var mitKalkulationGewichte = (KalkulationGewichte)ConversionHelper.ToInt16(beleg.Belegart.UserProperties(man)["USER_MitKalkulationGewichte"].Value);

			// Paletten Kalkulation soll vor dem Standard verarbeitet erfolgen
			// insbesondere muss die Anzahl der Pakete nach der Palettenkalkulation ausgerichtet sein
			if (mitKalkulationGewichte != KalkulationGewichte.Ohne)
				beleg.GarritixProperties.ShortValues["belnetorIgnoreRecalc"] = -1;

			foreach (var pos in beleg.Positionen)
				CalculateGewichte(man, pos, mitKalkulationGewichte);

			if (beleg.UserProperties.Contains("USER_Bruttogewicht"))
				beleg.UserProperties["USER_Bruttogewicht"].Value = Mathematic.Round(beleg.Positionen.Sum(p => ConversionHelper.ToDecimal(p.UserProperties["USER_Bruttogewicht"].Value)));

			if (beleg.UserProperties.Contains("USER_Nettogewicht"))
				beleg.UserProperties["USER_Nettogewicht"].Value = Mathematic.Round(beleg.Positionen.Sum(p => ConversionHelper.ToDecimal(p.UserProperties["USER_Nettogewicht"].Value)));

			if (beleg.UserProperties.Contains("USER_AnzahlVersandeinheiten"))
				beleg.UserProperties["USER_AnzahlVersandeinheiten"].Value = beleg.Positionen.Sum(p => ConversionHelper.ToInt32(p.UserProperties["USER_AnzahlVersandeinheiten"].Value));

			if (beleg.UserProperties.Contains("USER_AnzahlVersandeinheitenDezimal"))
				beleg.UserProperties["USER_AnzahlVersandeinheitenDezimal"].Value = Mathematic.Round(beleg.Positionen.Sum(p => ConversionHelper.ToDecimal(p.UserProperties["USER_AnzahlVersandeinheitenDezimal"].Value)));

			// Paletten Kalkulation Bewegungen tracken
			var Gewichte = 0m;
			// Adds up the carrier weights that the line pass stored, skipping lines that never got
			// a value.
			if (mitKalkulationGewichte == KalkulationGewichte.BruparMengenErgebnisbasis)
			{
				Gewichte = beleg.Positionen
									.Where(b => b.GARRITIXProperties.ExistParameter("belnetorGewichLT"))
									.Sum(b => b.GARRITIXProperties.DecimalValues["belnetorGewichLT"]);

				Gewichte = Mathematic.Round(Gewichte);
			}
			else if (mitKalkulationGewichte == KalkulationGewichte.Palettenmanagement)
			{
				var paletten = GetPalettenFullStructure(man, beleg);
				// A pallet found at several levels of the flat structure is counted only once.
				// Example: one pallet with 20 kg of carriers, listed at document and line level,
				// adds 20, not 40.
				var palKeys = paletten.Select(b => b.CollectionKey).Distinct();

				foreach (var palKey in palKeys)
				{
					var pal = paletten.FirstOrDefault(b => b.CollectionKey == palKey);

					// Only carriers of type Ladungstraeger add weight, and a pallet without a
					// carrier collection is skipped.
					if (pal != null && pal.LadungstraegerCol != null)
						Gewichte += Mathematic.Round(pal.LadungstraegerCol
							.Where(b => b.Typ == Ladungstraegertyp.Ladungstraeger)
							.Sum(b => b.Gewicht.GetValueOrDefault()));
				}
			}

			// The gross weight is only touched when there is carrier weight to add.
			if (beleg.UserProperties.Contains("USER_Bruttogewicht") && Gewichte != 0)
			{
				beleg.UserProperties["USER_Bruttogewicht"].Value = Mathematic.Round(
					ConversionHelper.ToDecimal(beleg.UserProperties["USER_Bruttogewicht"].Value) +
					Gewichte);
			}
		}
		/// <summary>
		/// forcely overwrite the belegprops from the beleg that we have some associated
		/// the data is used for abfs, bestf report and print job tracking
		/// but as we cannot do validation on the warehouse database level we just overwrite
		/// </summary>
		public static void OverwriteBelegProperties(PaletteItem palStamm, Beleg beleg)
		{
			// Does nothing if either argument is null.
			if (beleg == null)
				return;

			if (palStamm == null)
				return;

			// overwrite palletten-stammdaten with belegdata
			if (beleg.Erfassungsart == Erfassungsart.EK)
			{
				palStamm.Lieferant = beleg.A0Konto;
				palStamm.LieferantName1 = beleg.A0Name1;
				palStamm.LieferantName2 = beleg.A0Name2;
				palStamm.LieferantMatchcode = beleg.A0Matchcode;
				palStamm.LieferantAnrede = beleg.A0Anrede;
				palStamm.LieferantLand = beleg.A0Land;
				palStamm.LieferantOrt = beleg.A0Ort;
				palStamm.LieferantPLZ = beleg.A0Postleitzahl;
				palStamm.LieferantStrasse = beleg.A0Strasse;
				palStamm.LieferantZusatz = beleg.A0Zusatz;
				palStamm.LieferantILN = "";
				palStamm.VorIdEk = beleg.VorgangsHandleNew;
				palStamm.BelIDEK = beleg.HandleNew;
				palStamm.BelegnummerEK = beleg.BelegnummerFormatiert;
			}
			else
			{
				palStamm.KundeAdressNr = beleg.A1AdressNummer;
				palStamm.Kunde = beleg.A0Konto;
				palStamm.KundeName1 = beleg.A1Name1;
				palStamm.KundeName2 = beleg.A1Name2;
				palStamm.KundeMatchcode = beleg.A0Matchcode;
				palStamm.KundeAnrede = beleg.A1Anrede;
				palStamm.KundeLand = beleg.A1Land;
				palStamm.KundeOrt = beleg.A1Ort;
				palStamm.KundePLZ = beleg.A1Postleitzahl;
				palStamm.KundeStrasse = beleg.A1Strasse;
				palStamm.KundeZusatz = beleg.A1Zusatz;
				palStamm.KundeILN = "";
				palStamm.VorIdVk = beleg.VorgangsHandleNew;
				palStamm.BelIDVK = beleg.HandleNew;
				palStamm.BelegnummerVK = beleg.BelegnummerFormatiert;
			}
		}

		/// <summary>
		/// Assigns each pallet of the flat structure its running number in the document. The number
		/// comes from the pallet master held by the document's manager. It is only calculated when
		/// not already positive, which with a nullable number also covers a missing one, so numbers
		/// set earlier stay as they are.
		/// </summary>
		public static void CalculateLfdNummerInAbfBeleg(Mandant man, Beleg beleg)
		{
			var paletten = GetPalettenFullStructure(man, beleg);

			if (!paletten.Any())
				return;

			var palMgr = GetPalettenManager(man, beleg);

			if (palMgr == null)
				return;

			foreach (var pal in paletten)
			{
				var palStamm = palMgr.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr);

				if (!(palStamm.LfdNummerInAbfBeleg > 0))
					PaletteDataFunctions.CalcLfdNummerInAbfBeleg(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, palStamm, beleg.HandleNew, (short)beleg.Erfassungsart);

				pal.LfdNummerInAbfBeleg = palStamm.LfdNummerInAbfBeleg;
			}
		}

		/// <summary>
		/// Marks as shipped the pallets of the document, of each article line and of their BOM
		/// parts, recursing through nested reference parts. BOM header lines are not visited here,
		/// unlike in the weight calculation.
		/// </summary>
		public static void SetIstVersendet(Mandant man, Beleg beleg)
		{
			var palMgr = GetPalettenManager(man, beleg);

			if (palMgr == null)
				return;

			foreach (var pal in GetPaletten(man, beleg))
				SetIstVersendet(palMgr, pal);

			foreach (var pos in beleg.Positionen.Where(b => b.Positionstyp == Positionstyp.Artikel))
				SetIstVersendet(man, palMgr, pos);
		}

		private static void SetIstVersendet(Mandant man, PalettenManager palMgr, BelegPosition pos)
		{
			foreach (var pal in GetPaletten(man, pos))
				SetIstVersendet(palMgr, pal);

			if (pos.Stuecklistentyp != Stuecklistentyp.StuecklistenreferenzBestandteile)
				return;

			foreach (var stck in pos.Stueckliste)
				SetIstVersendet(man, palMgr, stck);
		}

		private static void SetIstVersendet(Mandant man, PalettenManager palMgr, BelegStueckliste stck)
		{
			foreach (var pal in GetPaletten(man, stck))
				SetIstVersendet(palMgr, pal);

			if (stck.Stuecklistentyp != Stuecklistentyp.StuecklistenreferenzBestandteile)
				return;

			foreach (var stck2 in stck.Stuecklisten)
				SetIstVersendet(man, palMgr, stck2);
		}

		/// <summary>
		/// Pallets without the user field are skipped. When the pallet has the field, the pallet
		/// master fetched from the manager must have it too, since it is written without a check.
		/// </summary>
		private static void SetIstVersendet(PalettenManager palMgr, PaletteItem pal)
		{
			if (!pal.UserDefinedFields.Contains("USER_IstVersendet"))
				return;

			pal.UserDefinedFields["USER_IstVersendet"].Value = true;
			var palStamm = palMgr.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr);
			palStamm.UserDefinedFields["USER_IstVersendet"].Value = true;
		}
		#endregion

		#region helper para

		/// <summary>
		/// Returns the distinct IDs of documents that have a pallet position with this
		/// Versandeinheit, year and StID. The join to the document table allows an optional filter
		/// on Belegkennzeichen.
		/// </summary>
		public static IEnumerable<int> GetBelIdsWithPalette(Mandant man, long versandeinheit, short belegJahr, int stId, Erfassungsart erfassungsArt, string belegkennzeichen)
		{
			// Here any kind other than EK selects the VK tables, while the other methods pick EK
			// for anything other than VK.
			var vkek = erfassungsArt == Erfassungsart.EK ? "EK" : "VK";

			var sql = $@"select distinct b.BelID from aba{vkek}PalettenPos pp with (readuncommitted)
			            inner join ELBELOR{vkek}Belege b with (readuncommitted)
			              on pp.Mandant = b.Mandant and pp.BelID = b.BelID
			            where b.Mandant = @mandant and pp.Versandeinheit = @versandeinheit and pp.BelegJahr = @belegJahr and pp.StId = @stId";
			
			// A null, empty or whitespace Belegkennzeichen adds no condition, so documents of
			// every Belegkennzeichen are returned.
			if (!string.IsNullOrWhiteSpace (belegkennzeichen))
				sql += $@" and b.Belegkennzeichen = @belegkennzeichen";

			var param = new {
				mandant = man.Id,
				versandeinheit,
				belegJahr,
				stId,
				belegkennzeichen
			};

			var result = man.MainDevice.Query<int>(sql, param);
			return result;
		}

		#endregion
	}
}
