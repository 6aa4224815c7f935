/*
 * Reads release candidates for sales (VK), purchasing (EK) and production (FA) documents from a
 * configured view or the abaMdeAutoFreigabe table, drops documents already referenced by MDE
 * target documents, and merges the rows into MdeFreigabeKey entries. Each Get...2Freigeben method
 * reads mandant properties for the source, the allowed document codes, the grouping level and a
 * day window. It then builds its SQL through GetFilterClause and calls FilterKeys and
 * GroupMdeFreigabeKeys in that order. The Get...2Delete methods only list distinct BelIds from a
 * caller-supplied view. BelegFreigabeData provides the target-document lookup used by FilterKeys,
 * plus account and delivery-date queries on the KHK document tables.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Linq;
using Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart;

namespace belnetor.Sage100.Wawi.Mde.Freigabe
{
	public static class BelegfreigabeSage100Data
	{
		/// <summary>
		/// Gets sales release keys. A non-blank freigabeSicht overrides the configured source, and
		/// in that case the document-code list stays empty, so no Belegkennzeichen filter is
		/// applied. Each query row is one position, so BelIdList and BelPosIdList hold single ids
		/// until grouping merges them.
		/// </summary>
		public static IEnumerable<MdeFreigabeKey> GetBelegeVerkauf2Freigeben(Mandant man, bool manuelleMenge, string freigabeSicht = null)
		{
			string quelle = freigabeSicht;
			// The origin setting decides the source. Keine throws unless the caller passed an
			// explicit view, Sicht reads the view name from another property, and any other value
			// uses the abaMdeAutoFreigabe table.
			var herkunft = (MdeBelegFreigabeHerkunft)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200441));
			var belegkennzeichen = new List<string>();
			if (string.IsNullOrWhiteSpace(quelle))
			{
				if (herkunft == MdeBelegFreigabeHerkunft.Keine)
					throw new ArgumentNullException("Quelle Datenherkunft (Sicht / Tabelle) in den MDE-Grundlagen nicht angegeben");
				quelle = herkunft == MdeBelegFreigabeHerkunft.Sicht ? ConversionHelper.ToString(man.PropertyManager.GetValue(250200442)) : "abaMdeAutoFreigabe";
				if (string.IsNullOrWhiteSpace(quelle))
					throw new ArgumentNullException("Quelle Datenherkunft (Sicht / Tabelle) in den MDE-Grundlagen nicht angegeben");
				// Spaces are stripped before splitting and empty entries are dropped. For example,
				// "VA, VL ,," becomes ["VA","VL"].
				belegkennzeichen.AddRange(ConversionHelper.ToString(man.PropertyManager.GetValue(250200417)).Replace(" ", "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
			}
			var freigabeEbene = (MdeBelegFreigabeEbene)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200458));
			short lieferzeitraum = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200444));
			// When manuelleMenge is false, every row gets a literal 0 as MengeBasis instead of the
			// source quantity.
			string mengeBasis = manuelleMenge ? "b.MengeBasis" : "0";
			// The source name is concatenated as text, so it must name an existing table or view.
			// All values go in as Dapper parameters. The join to KHKVKBelegarten keeps only rows
			// whose Belegkennzeichen is a sales document type.
			string sql = "select distinct BatchID, b.BelId as BelIdList, b.BelPosId as BelPosIdList, b.Belegkennzeichen, replace(b.MdeBelegkennzeichen, '<manuell>', '') AS MdeBelegkennzeichenDestination, b.MdeUserDestination, b.Liefertermin as Liefertermin, @Erfassungsart as Erfassungsart, "
				+ mengeBasis + " as MengeBasis from " + quelle
				+ " b with (readuncommitted) inner join KHKVKBelegarten ba with (readuncommitted) on ba.Kennzeichen = b.Belegkennzeichen where "
				+ GetFilterClause(herkunft, "VK", belegkennzeichen) + "  order by b.BelId";
			// Erfassungsart 4000 is echoed into every row. In AutoFreigabe mode GetFilterClause
			// also compares it with the source's Erfassungsart column. Dapper expands the code
			// list for "in @belegkennzeichen".
			List<MdeFreigabeKey> keys = GenericDeviceDapper.Query<MdeFreigabeKey>(man.MainDevice, sql,
				new { Mandant = man.Id, Erfassungsart = (short)4000, belegkennzeichen, lieferzeitraum, referenzTyp = "VK" }).ToList();
			// FilterKeys changes the list in place, so it must run before grouping.
			FilterKeys(man, keys, "VK");
			return GroupMdeFreigabeKeys(keys, freigabeEbene);
		}

		/// <summary>
		/// Works like the sales variant, but uses the purchasing property ids, the KHKEKBelegarten
		/// join and Erfassungsart 4100.
		/// </summary>
		public static IEnumerable<MdeFreigabeKey> GetBelegeEinkauf2Freigeben(Mandant man, bool manuelleMenge, string freigabeSicht = null)
		{
			string quelle = freigabeSicht;
			var herkunft = (MdeBelegFreigabeHerkunft)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200437));
			var belegkennzeichen = new List<string>();
			if (string.IsNullOrWhiteSpace(quelle))
			{
				if (herkunft == MdeBelegFreigabeHerkunft.Keine)
					throw new ArgumentNullException("Quelle Datenherkunft (Sicht / Tabelle) in den MDE-Grundlagen nicht angegeben");
				quelle = herkunft == MdeBelegFreigabeHerkunft.Sicht ? ConversionHelper.ToString(man.PropertyManager.GetValue(250200438)) : "abaMdeAutoFreigabe";
				if (string.IsNullOrWhiteSpace(quelle))
					throw new ArgumentNullException("Quelle Datenherkunft (Sicht / Tabelle) in den MDE-Grundlagen nicht angegeben");
				belegkennzeichen.AddRange(ConversionHelper.ToString(man.PropertyManager.GetValue(250200423)).Replace(" ", "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
			}
			var freigabeEbene = (MdeBelegFreigabeEbene)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200457));
			short lieferzeitraum = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200440));
			string mengeBasis = manuelleMenge ? "b.MengeBasis" : "0";
			string sql = "select distinct BatchID, b.BelId as BelIdList, b.BelPosId as BelPosIdList, b.Belegkennzeichen, replace(b.MdeBelegkennzeichen, '<manuell>', '') AS MdeBelegkennzeichenDestination, b.MdeUserDestination, b.Liefertermin as Liefertermin, @Erfassungsart as Erfassungsart, "
				+ mengeBasis + " as MengeBasis from " + quelle
				+ " b with (readuncommitted) inner join KHKEKBelegarten ba with (readuncommitted) on ba.Kennzeichen = b.Belegkennzeichen where "
				+ GetFilterClause(herkunft, "EK", belegkennzeichen) + "  order by b.BelId";
			List<MdeFreigabeKey> keys = GenericDeviceDapper.Query<MdeFreigabeKey>(man.MainDevice, sql,
				new { Mandant = man.Id, Erfassungsart = (short)4100, belegkennzeichen = belegkennzeichen.ToArray(), lieferzeitraum, referenzTyp = "EK" }).ToList();
			FilterKeys(man, keys, "EK");
			return GroupMdeFreigabeKeys(keys, freigabeEbene);
		}

		/// <summary>
		/// Production has no document-code filter and no join to a document-type table.
		/// Sollstarttermin is selected as Liefertermin, no MengeBasis column is read, and
		/// Erfassungsart is 7.
		/// </summary>
		public static IEnumerable<MdeFreigabeKey> GetBelegeProduktion2Freigeben(Mandant man, string freigabeSicht = null)
		{
			string quelle = freigabeSicht;
			var herkunft = (MdeBelegFreigabeHerkunft)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200480));
			if (string.IsNullOrWhiteSpace(quelle))
			{
				if (herkunft == MdeBelegFreigabeHerkunft.Keine)
					throw new ArgumentNullException("Quelle Datenherkunft (Sicht / Tabelle) in den MDE-Grundlagen nicht angegeben");
				quelle = herkunft == MdeBelegFreigabeHerkunft.Sicht ? ConversionHelper.ToString(man.PropertyManager.GetValue(250200475)) : "abaMdeAutoFreigabe";
				if (string.IsNullOrWhiteSpace(quelle))
					throw new ArgumentNullException("Quelle Datenherkunft (Sicht / Tabelle) in den MDE-Grundlagen nicht angegeben");
			}
			var freigabeEbene = (MdeBelegFreigabeEbene)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200473));
			short lieferzeitraum = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200471));
			string sql = "select distinct BatchID, b.BelId as BelIdList, b.BelPosId as BelPosIdList, replace(b.MdeBelegkennzeichen, '<manuell>', '') AS MdeBelegkennzeichenDestination, b.MdeUserDestination, b.Sollstarttermin as Liefertermin, @Erfassungsart as Erfassungsart from "
				+ quelle + " b with (readuncommitted) where " + GetFilterClause(herkunft, "FA", null) + " order by b.BelId";
			List<MdeFreigabeKey> keys = GenericDeviceDapper.Query<MdeFreigabeKey>(man.MainDevice, sql,
				new { Mandant = man.Id, Erfassungsart = (short)7, lieferzeitraum, referenzTyp = "FA" }).ToList();
			FilterKeys(man, keys, "FA");
			return GroupMdeFreigabeKeys(keys, freigabeEbene);
		}

		/// <summary>
		/// Needs an explicit view and filters only by mandant: there is no date window, FilterKeys
		/// or grouping. Each returned key carries only BelIdList and Erfassungsart.
		/// </summary>
		public static IEnumerable<MdeFreigabeKey> GetBelegeVerkauf2Delete(Mandant man, string freigabeSicht)
		{
			if (string.IsNullOrWhiteSpace(freigabeSicht))
				throw new ArgumentNullException("Quelle Datenherkunft (Sicht) nicht angegeben");
			string sql = "select distinct b.BelId as BelIdList, @Erfassungsart as Erfassungsart from " + freigabeSicht
				+ " b with (readuncommitted) inner join KHKVKBelegarten ba with (readuncommitted) on ba.Kennzeichen = b.Belegkennzeichen where b.Mandant = @Mandant order by b.BelId";
			return GenericDeviceDapper.Query<MdeFreigabeKey>(man.MainDevice, sql, new { Mandant = man.Id, Erfassungsart = (short)4000 }).ToList();
		}

		public static IEnumerable<MdeFreigabeKey> GetBelegeEinkauf2Delete(Mandant man, string freigabeSicht)
		{
			if (string.IsNullOrWhiteSpace(freigabeSicht))
				throw new ArgumentNullException("Quelle Datenherkunft (Sicht) nicht angegeben");
			string sql = "select distinct b.BelId as BelIdList, @Erfassungsart as Erfassungsart from " + freigabeSicht
				+ " b with (readuncommitted) inner join KHKEKBelegarten ba with (readuncommitted) on ba.Kennzeichen = b.Belegkennzeichen where b.Mandant = @Mandant order by b.BelId";
			return GenericDeviceDapper.Query<MdeFreigabeKey>(man.MainDevice, sql, new { Mandant = man.Id, Erfassungsart = (short)4100 }).ToList();
		}

		/// <summary>
		/// freigabeSicht defaults to null, but null or blank still throws, so callers must always
		/// supply it.
		/// </summary>
		public static IEnumerable<MdeFreigabeKey> GetBelegeProduktion2Delete(Mandant man, string freigabeSicht = null)
		{
			if (string.IsNullOrWhiteSpace(freigabeSicht))
				throw new ArgumentNullException("Quelle Datenherkunft (Sicht) nicht angegeben");
			string sql = "select distinct b.BelId as BelIdList, @Erfassungsart as Erfassungsart from " + freigabeSicht
				+ " b with (readuncommitted) where b.Mandant = @Mandant order by b.BelId";
			return GenericDeviceDapper.Query<MdeFreigabeKey>(man.MainDevice, sql, new { Mandant = man.Id, Erfassungsart = (short)7 }).ToList();
		}

		/// <summary>
		/// Runs one target-document query per key, using that key's BelId and destination code,
		/// with notVerarbeitet false so processed target documents count too. A BelId found for any
		/// key removes every key with that BelId, whatever its destination. For example, keys for
		/// BelIds 10 and 11 where only 10 has a target document leave only 11.
		/// </summary>
		private static void FilterKeys(Mandant man, List<MdeFreigabeKey> keys, string referenzTyp)
		{
			var belIds2Filter = new List<MdeBelegKey>();
			foreach (MdeFreigabeKey key in keys)
			{
				belIds2Filter.AddRange(BelegFreigabeData.GetAbfBelIdsWithMdeSollbelege(man, new[] { ConversionHelper.ToInt32(key.BelIdList) }, referenzTyp, key.MdeBelegkennzeichenDestination, false).ToArray());
			}
			ListExtensions.Remove(keys, k => belIds2Filter.Select(b => b.ReferenzBelId).Contains(ConversionHelper.ToInt32(k.BelIdList)));
		}

		/// <summary>
		/// Builds the shared WHERE part. A null date counts as today, so with a window of 3 days a
		/// row passes when its date is at most now plus 3 days, and past dates always pass.
		/// </summary>
		private static string GetFilterClause(MdeBelegFreigabeHerkunft freigabeHerkunft, string referenzTyp, List<string> belegkennzeichen = null)
		{
			string clause = " b.Mandant = @Mandant and isnull(" + (referenzTyp != "FA" ? "b.Liefertermin" : "b.Sollstarttermin") + ", GetDate()) <= DateAdd(DAY, @lieferzeitraum, GetDate())";
			// AutoFreigabe rows must match the passed Erfassungsart and have no target document
			// yet. The code list is ignored in this mode.
			if (freigabeHerkunft == MdeBelegFreigabeHerkunft.AutoFreigabe)
				return clause + " and Erfassungsart = @Erfassungsart and isnull(SollbelegExist, 0) = 0";
			// An empty code list adds no condition, so every document code passes.
			if (belegkennzeichen != null && belegkennzeichen.Any())
				clause += " and b.Belegkennzeichen in @belegkennzeichen";
			return clause;
		}

		/// <summary>
		/// BatchID grouping is used only when every row has a non-blank BatchID. A single blank row
		/// switches the whole set to level-based grouping. An empty list goes to GroupByBatchID and
		/// yields an empty result.
		/// </summary>
		private static IEnumerable<MdeFreigabeKey> GroupMdeFreigabeKeys(List<MdeFreigabeKey> mdeFreigabeKeys, MdeBelegFreigabeEbene freigabeEbene)
		{
			return !mdeFreigabeKeys.Exists(k => string.IsNullOrWhiteSpace(k.BatchID))
				? GroupByBatchID(mdeFreigabeKeys)
				: GroupByFreigabeEbene(mdeFreigabeKeys, freigabeEbene);
		}

		private static IEnumerable<MdeFreigabeKey> GroupByFreigabeEbene(List<MdeFreigabeKey> mdeFreigabeKeys, MdeBelegFreigabeEbene freigabeEbene)
		{
			var result = new List<MdeFreigabeKey>();
			// Levels other than Beleg and Liefertermin match no case and return an empty list.
			switch (freigabeEbene)
			{
				case MdeBelegFreigabeEbene.Beleg:
					// Produces one key per document, code, destination and user. BatchID,
					// Liefertermin and MengeBasis are not carried into the merged key.
					var belegGroups = mdeFreigabeKeys.GroupBy(k => new { k.BelIdList, k.Erfassungsart, k.Belegkennzeichen, k.MdeBelegkennzeichenDestination, k.MdeUserDestination });
					foreach (var group in belegGroups)
					{
						var key = new MdeFreigabeKey
						{
							BelIdList = group.Key.BelIdList,
							Erfassungsart = group.Key.Erfassungsart,
							Belegkennzeichen = group.Key.Belegkennzeichen,
							MdeBelegkennzeichenDestination = group.Key.MdeBelegkennzeichenDestination,
							MdeUserDestination = group.Key.MdeUserDestination
						};
						// For example, BelId "5" with positions 7, 0 and 9 gives "5::7,5::9",
						// because position ids at or below zero are skipped.
						key.BelPosIdList = string.Join(",", GetBelPosIdList(key.BelIdList, group.AsEnumerable()));
						result.Add(key);
					}
					break;
				case MdeBelegFreigabeEbene.Liefertermin:
					// Using Liefertermin.Date drops the time of day, so positions of one document
					// due on the same day merge even if their times differ.
					var terminGroups = mdeFreigabeKeys.GroupBy(k => new { k.BelIdList, k.Erfassungsart, k.Belegkennzeichen, k.MdeBelegkennzeichenDestination, k.MdeUserDestination, Liefertermin = k.Liefertermin.Date });
					foreach (var group in terminGroups)
					{
						var key = new MdeFreigabeKey
						{
							BelIdList = group.Key.BelIdList,
							Erfassungsart = group.Key.Erfassungsart,
							Belegkennzeichen = group.Key.Belegkennzeichen,
							MdeBelegkennzeichenDestination = group.Key.MdeBelegkennzeichenDestination,
							MdeUserDestination = group.Key.MdeUserDestination,
							Liefertermin = group.Key.Liefertermin
						};
						key.BelPosIdList = string.Join(",", GetBelPosIdList(key.BelIdList, group.AsEnumerable()));
						result.Add(key);
					}
					break;
			}
			return result;
		}

		private static IEnumerable<MdeFreigabeKey> GroupByBatchID(List<MdeFreigabeKey> mdeFreigabeKeys)
		{
			var result = new List<MdeFreigabeKey>();
			// Batches can span several documents, so BelId is not part of the grouping key.
			// Document codes and dates are not carried over.
			var groups = mdeFreigabeKeys.GroupBy(k => new { k.BatchID, k.Erfassungsart, k.MdeBelegkennzeichenDestination, k.MdeUserDestination });
			foreach (var group in groups)
			{
				var key = new MdeFreigabeKey
				{
					BatchID = group.Key.BatchID,
					Erfassungsart = group.Key.Erfassungsart,
					MdeBelegkennzeichenDestination = group.Key.MdeBelegkennzeichenDestination,
					MdeUserDestination = group.Key.MdeUserDestination
				};
				var belIds = new List<string>();
				belIds.AddRange(group.Select(k => k.BelIdList).Distinct());
				var belPosIds = new List<string>();
				foreach (MdeFreigabeKey item in group)
				{
					// Blank and zero position ids are skipped. For example, rows (B1, 5, 7), (B1,
					// 5, 0) and (B1, 6, 9) give BelIdList "5,6" and BelPosIdList "5::7,6::9".
					foreach (string belPosId in item.BelPosIdList.Split(','))
					{
						if (string.IsNullOrWhiteSpace(belPosId))
							continue;
						if (ConversionHelper.ToInt32(belPosId) == 0)
							continue;
						belPosIds.Add(item.BelIdList + "::" + belPosId);
					}
				}
				key.BelIdList = string.Join(",", belIds);
				key.BelPosIdList = string.Join(",", belPosIds);
				result.Add(key);
			}
			return result;
		}

		/// <summary>
		/// Expects each row's BelPosIdList to hold a single id. Rows whose id is not above zero are
		/// left out, and the rest are prefixed with the document id.
		/// </summary>
		private static List<string> GetBelPosIdList(string belId, IEnumerable<MdeFreigabeKey> group)
		{
			var result = new List<string>();
			foreach (MdeFreigabeKey key in group.Where(k => ConversionHelper.ToInt32(k.BelPosIdList) > 0))
				result.Add(belId + "::" + key.BelPosIdList);
			return result;
		}
	}

	public static class BelegFreigabeData
	{
		/// <summary>
		/// Returns true when a non-target MDE document (IstSollbeleg = 0) references the BelId with
		/// the given type, either on its header or through a position reference. The left join
		/// keeps header-only matches. With notVerarbeitet it counts only unprocessed documents. A
		/// non-blank MachineID narrows the match to documents whose Referenz machine, session and
		/// MdeBelID equal the key's.
		/// </summary>
		public static bool MdeBelegIstExists(Mandant mandant, MdeBelegKey mdeBelegKey, string referenzTyp, bool notVerarbeitet = true)
		{
			string sql = "select abaMdeBelege.MdeBelID from abaMdeBelege with (readuncommitted) left join abaMdeBelegePositionenReferenz with (readuncommitted) on abaMdeBelegePositionenReferenz.Mandant = abaMdeBelege.Mandant and abaMdeBelegePositionenReferenz.MachineID = abaMdeBelege.MachineID and abaMdeBelegePositionenReferenz.SessionID = abaMdeBelege.SessionID and abaMdeBelegePositionenReferenz.MdeBelID = abaMdeBelege.MdeBelID where abaMdeBelege.Mandant = @Mandant and abaMdeBelege.IstSollbeleg = 0 and ((abaMdeBelege.ReferenzBelID = @referenzBelId and abaMdeBelege.ReferenzTyp = @referenzTyp)  or (abaMdeBelegePositionenReferenz.ReferenzBelID = @referenzBelId and abaMdeBelegePositionenReferenz.ReferenzTyp = @referenzTyp))";
			if (notVerarbeitet)
				sql += " and abaMdeBelege.IstVerarbeitet = 0";
			if (!string.IsNullOrWhiteSpace(mdeBelegKey.MachineID))
				sql += " and abaMdeBelege.ReferenzMachineID = @machineId and abaMdeBelege.ReferenzSessionID = @sessionId and abaMdeBelege.ReferenzMdeBelID = @mdeBelId";
			IEnumerable<long> ids = GenericDeviceDapper.Query<long>(mandant.MainDevice, sql,
				new { Mandant = mandant.Id, mdeBelId = mdeBelegKey.MdeBelID, machineId = mdeBelegKey.MachineID, sessionId = mdeBelegKey.SessionID, referenzBelId = mdeBelegKey.ReferenzBelId, referenzTyp });
			return ids.Any();
		}

		public static IEnumerable<MdeBelegKey> GetAbfBelIdsWithMdeSollbelege(Mandant mandant, int[] referenzBelIds, string referenzTyp, string mdeBelegkennzeichen = null, bool notVerarbeitet = true)
		{
			// Joins position references to positions, documents and document types. It keeps only
			// target documents (IstSollBeleg = -1) whose type does not have IstVersandVK set.
			// ReferenzBelID falls back to the header when the position reference is null, and
			// InBearbeitung is read as MachineID.
			string sql = "select distinct isnull(mbpr.ReferenzBelID, mb.ReferenzBelID) ReferenzBelID, mb.SessionId, mb.MdeBelID, mb.InBearbeitung as MachineID, mb.MdeBelegkennzeichen, mb.IstBearbeitet, mb.IstVerarbeitet from abaMdeBelegePositionenReferenz mbpr with(readuncommitted) inner join abaMdeBelegePositionen mbp with(readuncommitted) on mbpr.Mandant = mbp.Mandant and mbpr.MdeBelID = mbp.MdeBelID and mbpr.SessionID = mbp.SessionID and mbpr.MachineID = mbp.MachineID and mbpr.MdeBelPosID = mbp.MdeBelPosID inner join abaMdeBelege mb with(readuncommitted) on mbp.Mandant = mb.Mandant and mbp.MdeBelID = mb.MdeBelID and mbp.SessionID = mb.SessionID and mbp.MachineID = mb.MachineID inner join abaMdeBelegarten mba with(readuncommitted) on mba.Kennzeichen = mb.MdeBelegkennzeichen where mbpr.Mandant = @Mandant and mbpr.ReferenzBelID in @referenzBelIds and mbpr.ReferenzTyp = @referenzTyp and isnull(mba.IstVersandVK, 0) = 0 and mb.IstSollBeleg = -1";
			if (!string.IsNullOrWhiteSpace(mdeBelegkennzeichen))
				sql += " and mb.MdeBelegkennzeichen = @mdeBelegkennzeichen";
			// Excludes target documents that are already marked as edited or processed; null flags
			// count as not set.
			if (notVerarbeitet)
				sql += " and isnull(mb.IstBearbeitet, 0) = 0 and isnull(mb.IstVerarbeitet, 0) = 0";
			return GenericDeviceDapper.Query<MdeBelegKey>(mandant.MainDevice, sql,
				new { Mandant = mandant.Id, referenzBelIds, referenzTyp, mdeBelegkennzeichen });
		}

		/// <summary>
		/// Erfassungsart 4100 reads the purchasing document table and any other value reads the
		/// sales table. A blank or missing A0Empfaenger returns null without looking up an account.
		/// </summary>
		public static KontokorrentItem GetKontokorrent(Mandant mandant, int belId, Erfassungsart erfassungsart)
		{
			string tabelle = (int)erfassungsart == 4100 ? "KHKEKBelege" : "KHKVKBelege";
			string sql = "select A0Empfaenger from " + tabelle + " with (readuncommitted) where Mandant = @Mandant and BelID = @belId";
			string konto = GenericDeviceDapper.ExecuteScalar<string>(mandant.MainDevice, sql, new { Mandant = mandant.Id, belId });
			if (string.IsNullOrWhiteSpace(konto))
				return null;
			return mandant.MainDevice.Entities.Kontokorrent.GetItem(konto, mandant.Id);
		}

		/// <summary>
		/// Returns positions whose Liefertermin is later than lieferterminMax, in the purchasing or
		/// sales table chosen by Erfassungsart.
		/// </summary>
		public static IEnumerable<int> GetBelPosIdsMaxLiefertermin(Mandant mandant, List<int> belPosIds, Erfassungsart erfassungsart, DateTime lieferterminMax)
		{
			string tabelle = (int)erfassungsart == 4100 ? "KHKEKBelegePositionen" : "KHKVKBelegePositionen";
			string sql = "select distinct BelPosID from " + tabelle + " with (readuncommitted) where Mandant = @Mandant and Liefertermin > @lieferterminMax";
			// An empty id list skips this filter, so every later-dated position of the mandant is
			// returned rather than none.
			if (belPosIds.Any())
				sql += " and BelPosID in @belPosIds";
			return GenericDeviceDapper.Query<int>(mandant.MainDevice, sql, new { Mandant = mandant.Id, lieferterminMax, belPosIds });
		}
	}
}
