using System;
using Renlarex.Core.Data;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Extensions;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Pps;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung
{
	/// <summary>
	/// Helfer-Klasse Belegzuordnung PPS.
	/// </summary>
	public static class BelegZuordnungPpsHelper
	{
		/// <summary>
		/// Die Erfassungssitzung-ID abfragen
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <returns></returns>
		public static int CreateErfassungsId(Mandant man)
		{
			// Draws the next number from the counter kept for entry sessions of this client;
			// callers treat zero as meaning no session.
			return man.MainDevice.GetTan("abaTmpZusatzkostenBelegZrdngPpsSitzungen", man.Id);
		}

		/// <summary>
		/// Die Sitzungs-ID aus dem Beleg-Position-Evaluations-Feld laden.
		/// </summary>
		/// <param name="position"></param>
		/// <returns></returns>
		public static int GetBelegPositionErfassungsId(BelegPosition position)
		{
			// Zero is returned when the position has no stored session ID; callers read zero as
			// "no session".
			int result = 0;

			// An empty parameter bag is created on first access so later reads and writes need no
			// null check.
			if (position.GARRITIXProperties == null)
				position.GARRITIXProperties = new Renlarex.OfficeLine.Shared.ParameterBag();

			if (position.GARRITIXProperties.ExistParameter("belnetorZusatzkostenBelegPositionErfassungsIdBelegZuPps"))
				result = position.GARRITIXProperties.IntegerValues["belnetorZusatzkostenBelegPositionErfassungsIdBelegZuPps"];

			return result;
		}

		/// <summary>
		/// Im Beleg-Position-Evaluations-Feld die Sitzungs-ID wenn noch nicht vorhanden setzen.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="pos"></param>
		public static void SetBelegPositionErfassungsId(Mandant man, BelegPosition pos)
		{
			int erfassungId = GetBelegPositionErfassungsId(pos);
			// An existing session ID is kept; a new one is drawn only when none is stored yet.
			if (erfassungId != 0)
				return;

			erfassungId = BelegZuordnungPpsHelper.CreateErfassungsId(man);
			BelegZuordnungPpsHelper.SetBelegPositionErfassungsId(pos, erfassungId);
		}

		/// <summary>
		/// Im Beleg-Position-Evaluations-Feld die Sitzungs-ID neu setzen.
		/// Die vorhandene ID wird überschrieben.
		/// </summary>
		/// <param name="pos"></param>
		/// <param name="erfassungsId"></param>
		public static void SetBelegPositionErfassungsId(BelegPosition pos, int erfassungsId)
		{
			if (pos.GARRITIXProperties == null)
				pos.GARRITIXProperties = new ParameterBag();

            // Overwrites any session ID already stored on the position.
            pos.GARRITIXProperties.IntegerValues["belnetorZusatzkostenBelegPositionErfassungsIdBelegZuPps"] = erfassungsId;
		}

		/// <summary>
		/// Vorbereitung der Beleg-Zuordnung PPS 
		/// und die Erfassungs-Sitzung in EVL-Feld zum BelegPosition speichern.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="pos">Beleg-Position</param>
		public static void PrepareBelegPositionErfassungSitzung(Mandant man, BelegPosition pos)
		{
			try
			{
				int erfassungsId = GetBelegPositionErfassungsId(pos);
				// A new session ID is drawn only when the position has none yet, so repeated calls
				// for the same position keep using the same session.
				if (erfassungsId == 0)
				{
					// Erfassungs-ID erstellen und zum Beleg-Position speichern.
					SetBelegPositionErfassungsId(man, pos);
					erfassungsId = GetBelegPositionErfassungsId(pos);
				}

				var item = BelegZuordnungPpsSitzungData.GetItem(man, erfassungsId);
				var now = DateTime.Now;
				if (item == null)
				{
					// item erstellen
					var ewInfo = man.WaehrungsManager.GetEigenwaehrung(-1);
					
					// Parts that are null become empty text; the caption is cut to 50 characters,
					// for example to a field of that length.
					string bezeichnung = pos.Parent?.Belegart?.Bezeichnung + " " + pos.Parent?.BelegnummerFormatiert + " Pos." + pos.Positionsnummer + ": " + pos.Artikelnummer;
					if (bezeichnung.Length > 50)
						bezeichnung = bezeichnung.Substring(0, 50);

					item = new BelegZuordnungPpsSitzungItem
					{
						Mandant = man.Id,
						Sitzung = erfassungsId,
						Bezeichnung = bezeichnung,
						Datum = now,
						Benutzer = man.Benutzer.Name,
						EwNks = ewInfo.Nachkommastellen,
						EwWkz = ewInfo.Wkz
					};
				}

				// The quantity is formatted with up to four decimal places, for example 2.5
				// becomes "2.5" and 3 becomes "3".
				var positionstext = $"Pos.{pos.Positionsnummer}: {pos.Artikelnummer} ({pos.Menge:0.####} {pos.Mengeneinheit})";

				if (positionstext.Length > 50)
					positionstext = positionstext.Substring(0, 50);

				item.Erfassungsart = pos.Erfassungsart; // OfficelineBeleg.Erfassungsart
				// The handles may be zero while the document or position has not been saved yet;
				// SaveBelegZuordnungPps prepares the session again once both are known.
				item.BelId = pos.GetBelegHandleOrHandleNew();
				item.BelPosId = pos.GetHandleOrHandleNew();
				// The unique document key is left empty because the same value cannot be stored
				// for several sessions.
				item.BelegUid = null; // Unique Field -> can not be saved for multiple documents and restored.

				string belegPosUid = BasicFunctions.GetBelegPositionKey(pos);
				// When the position has no key yet, creating the positions info is done only for
				// its side effect of setting the key, which is then read again.
				if (String.IsNullOrWhiteSpace(belegPosUid))
				{
					// --- erstellen der BelegPosUID erzwingen für PaKauf
					var posInfo = new ZusatzkostenPositionsInfo(pos);
					belegPosUid = BasicFunctions.GetBelegPositionKey(pos);
				}

				item.BelegPosUid = belegPosUid;

				item.Positionstext = positionstext;
				item.Artikelnummer = pos.Artikelnummer;
				item.AuspraegungId = pos.AuspraegungsHandle;
				item.VariantenText = pos.AuspraegungText;
				item.Matchcode = pos.Matchcode;
				item.Bezeichnung1 = pos.Bezeichnung1;
				item.Bezeichnung2 = pos.Bezeichnung2;
				item.GesamtpreisEw = pos.GesamtpreisInternEW;
				item.DatumGeaendert = now;

				// load FaKostenart from Zusatzkosten stamm.
				var kostenart = ZusatzkostenArtItemData.GetKostenartByArtikelnummer(man, item.Artikelnummer, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa);
				if (kostenart != null)
				{
					item.Kostenart = kostenart.Kostenart;
					item.KostenartBezeichnung = kostenart.Bezeichnung;
				}



				// --- save item
				BelegZuordnungPpsSitzungData.Upsert(man, item);

				var posZusatzkosten = BelegZuordnungPpsData.GetSitzungItems(man, item.Sitzung);
				// Once any row of the session has a booked amount other than zero, the stored
				// costs are not loaded again, so edits made in the session are not overwritten by
				// a reload.
				if (posZusatzkosten.Any(p => p.BetragGebucht.GetValueOrDefault() != 0))
					return; // Es wurden bereits Zusatzkosten gebucht. Keine weiteren laden.

				// Beleg-Zusatzkosten laden.
				ReadZusatzkosten(man, item);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Laden der FA-Belege in den Rahmen der Erfassungs-Sitzung.
		/// Dafür benötigt wird die Sitzungserfassung und das Beleg sowie Belegposition.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="erfassungsId">Erfassungs-ID für Belegsitzung</param>
		public static void ResetSitzungErfassungFaBelege(Mandant man, int erfassungsId)
		{
			// Zero is not a valid session ID, so nothing is deleted or reloaded for it.
			if (erfassungsId == 0) throw new ArgumentNullException(nameof(erfassungsId));

			try
			{
				// The existing allocation rows of the session are deleted first so that the reload
				// below starts from the stored costs only.
				BelegZuordnungPpsData.DeleteBelegZuordnungPps(man, erfassungsId);

				// -> Belegpos-Item
				var sitzungItem = BelegZuordnungPpsSitzungData.GetItem(man, erfassungsId);

				ReadZusatzkosten(man, sitzungItem);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Laden der FA-Belege in den Rahmen der Erfassungs-Sitzung.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="erfassungsId">Sitzungs-ID</param>
		/// <param name="belIdVon"></param>
		/// <param name="belIdBis"></param>
		/// <param name="artikelnummer"></param>
		/// <param name="auspraegungId"></param>
		/// <param name="nichtBeendet"></param>
		/// <param name="kostenart">Kostenart der eingefügten Zeilen, wenn gesetzt</param>
		public static void InsertBelegZuordnungFaBelege(
			Mandant man, int erfassungsId, int? belIdVon, int? belIdBis, string artikelnummer, int? auspraegungId, bool? nichtBeendet, string kostenart)
		{
			var belegZuordnungList = BelegZuordnungPpsData.GetSitzungItems(man, erfassungsId).ToList();

			var belegZuordnungListNew = BelegZuordnungPpsData.GetSelectedFaBelege(
				man, erfassungsId, belIdVon, belIdBis, artikelnummer, auspraegungId, nichtBeendet).ToList();
			if (!string.IsNullOrEmpty(kostenart)) belegZuordnungListNew.ForEach(p => p.Kostenart = kostenart);

			// -> belegZuordnungList mergen
			BelegZuordnungPpsItem.Merge(belegZuordnungList, belegZuordnungListNew.ToList());

			BelegZuordnungPpsData.Save(man, belegZuordnungList);
		}

		/// <summary>
		/// Aktuallisieren der FA-Belege in den Rahmen der Erfassungs-Sitzung.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="erfassungsId">Sitzungs-ID</param>
		public static void UpdateBelegZuordnungFaBelege(Mandant man, int erfassungsId)
		{
			var belegZuordnungList = BelegZuordnungPpsData.GetSitzungItems(man, erfassungsId).ToList();

			var faBelege = BelegZuordnungPpsData.GetSitzungFaBelege(man, erfassungsId, 
				belegZuordnungList.Select(p => p.BelId).Distinct().ToList());

			// -> belegZuordnungList update anhand faBelege
			BelegZuordnungPpsItem.UpdateFaInfo(belegZuordnungList, faBelege.ToList());

			BelegZuordnungPpsData.Save(man, belegZuordnungList);
		}

		/// <summary>
		/// Beleg-Zusatzkosten laden und in die Zuordnungstabelle übertragen.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="sitzungItem"></param>
		public static void ReadZusatzkosten(Mandant man, BelegZuordnungPpsSitzungItem sitzungItem)
		{
			if (sitzungItem == null) throw new ArgumentNullException(nameof(sitzungItem));
			if (sitzungItem.Sitzung == 0) throw new ArgumentException(Properties.Resources.ErrSitzungIstLeer, nameof(sitzungItem));

			// when not Selected, fInDelete -> BelId and BelPosId will empty
			if (sitzungItem.BelId == 0 || sitzungItem.BelPosId == 0)
				return; // Keine Position zum laden vorhanden.

			try
			{
				// -> Belegpos-Zusatzkosten
				var belegeZusatzkosten = FaBelegeZusatzkostenData.GetBelegZusatzkosten(man, 
					ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa, 
					sitzungItem.Erfassungsart, 
					sitzungItem.BelId, 
					sitzungItem.BelPosId, 
					false); // Last is backup data

				// With no stored costs the existing session rows are left unchanged.
				if (!belegeZusatzkosten.Any()) return;

				IList<BelegZuordnungPpsItem> belegZuordnungList = new List<BelegZuordnungPpsItem>();

				belegeZusatzkosten.ForEach(ck =>
				{
					var bzp = CreateBelegZuordnungPpsItem(man, sitzungItem, ck);
					belegZuordnungList.Add(bzp);
				});

				// in Zuordnungstabelle speichern.

				var bzpSave = BelegZuordnungPpsData.GetSitzungItems(man, sitzungItem.Sitzung).ToList();

				// The loaded costs are merged into the rows already stored for the session before
				// saving, rather than replacing them.
				BelegZuordnungPpsItem.Merge(bzpSave, belegZuordnungList);

				BelegZuordnungPpsData.Save(man, bzpSave);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Nach einem Beleten-Datensatz esistieren Prozess
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="beleg">Beleg</param>
		/// <param name="saveMode">Speichermodus</param>
		/// <param name="lockBeleg">Ob eine Sperre gesetzt werden soll. (Für Internal)</param>
		/// <param name="useOwnTransaction">Ob der Datensatz in eine Transaktion geschrieben werden soll.</param>
		/// <param name="errors">Ausgabe der Warnungen und Meldungen.</param>
		/// <returns></returns>
		public static bool BelegAfterSave(Mandant man, Beleg beleg, ZkEnum.SaveMode saveMode, bool lockBeleg, bool useOwnTransaction,
			ApplicationStateInfo errors)
		{
			var myTransActive = false;
			try
			{
				// Standard mode carries on to create feedback entries; archive mode returns before
				// any transaction is opened or data is touched.
				if (saveMode == ZkEnum.SaveMode.Standard)
				{
					// --- normal nach erfassen -> Kosten für FA rückmelden
				}
				else if (saveMode == ZkEnum.SaveMode.Archive)
				{
					return true;
				}

				if (useOwnTransaction)
				{
					if (man.MainDevice.GenericConnection.PendingRollback)
						throw new OfficeLineException(25020, "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");

					man.MainDevice.GenericConnection.BeginTransaction();
					myTransActive = true;
				}

				IList<int> faBelegeAffected = new List<int>();

				var bearbeiterNummer = man.GetMitarbeiternummer( beleg.Bearbeiter);

				// all created positions and process rueckmeldung
				foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
				{
					int benchmarkId = GetBelegPositionErfassungsId(pos);
					if (benchmarkId == 0)
						continue;

					// FaBelegeZusatzkosten löschen für Position ohne Speciale Properties (RueckmeldungId = 0)
					var belegeZusatzkostenOld = FaBelegeZusatzkostenData.GetBelegZusatzkosten(man, 
						ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa, 
						beleg.Erfassungsart, beleg.GetHandleOrHandleNew(), pos.GetHandleOrHandleNew(),
						istGeloescht: true);

					// Löschen der FA-Zusatzkosten Position für PPS-Rückmeldung löschen
					if (belegeZusatzkostenOld.Any(p => p.RueckmeldungId == 0))
					{
						var deleteItems = belegeZusatzkostenOld.Where(p => p.RueckmeldungId == 0).ToList();
						deleteItems.ForEach(z =>
						{
							belegeZusatzkostenOld.Remove(z);
						});
					}

					IList<FaBelegeZusatzkostenItem> belegeZusatzkostenNew = 
						FaBelegeZusatzkostenData.GetBelegZusatzkosten(man, 
							ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa, 
							beleg.Erfassungsart, beleg.GetHandleOrHandleNew(), pos.GetHandleOrHandleNew(),
							istGeloescht: false);

					// New records that already carry a feedback ID were fed back before; removing
					// them keeps a second feedback entry from being created for the same cost.
					if (belegeZusatzkostenNew.Any(p => p.RueckmeldungId != 0))
					{
						var deleteItems = belegeZusatzkostenNew.Where(p => p.RueckmeldungId != 0).ToList();
						deleteItems.ForEach(z =>
						{
							belegeZusatzkostenNew.Remove(z);
						});
					}

					// komplette position werden immer gelöscht und neu erstellt, da erste Buchung bereits nder FaBelegeZusatzkosten gespeichert.

					DeletePositionRueckmeldungen(man, belegeZusatzkostenOld, faBelegeAffected, errors);

					CreatePositionRueckmeldungen(man, beleg, belegeZusatzkostenNew, bearbeiterNummer, faBelegeAffected, errors);

					// zum Schluss altes löschen FaBelegeZusatzkosten
					FaBelegeZusatzkostenData.DeleteBelegZusatzkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa, 
						beleg.Erfassungsart, beleg.GetHandleOrHandleNew(), pos.GetHandleOrHandleNew(),
						istGeloescht: true);                                
				}

				// gelöschte Positionen behandeln
				foreach (var pos in beleg.PositionenDeleted.Where(p => p.Positionstyp == Positionstyp.Artikel))
				{
					// gelöschte Positionen -> FaBelegeZusatzkosten löschen
					// FaBelegeZusatzkosten löschen für Position ohne Speciale Properties (RueckmeldungId = 0)
					var belegeZusatzkostenOld = FaBelegeZusatzkostenData.GetBelegZusatzkosten(man, 
						ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa, 
						beleg.Erfassungsart, beleg.GetHandleOrHandleNew(), pos.GetHandleOrHandleNew(),
						istGeloescht: true);

					if (belegeZusatzkostenOld.Any(p => p.RueckmeldungId == 0))
					{
						var deleteItems = belegeZusatzkostenOld.Where(p => p.RueckmeldungId == 0).ToList();
						deleteItems.ForEach(z =>
						{
							belegeZusatzkostenOld.Remove(z);
						});
					}

					DeletePositionRueckmeldungen(man, belegeZusatzkostenOld, faBelegeAffected, errors);

					// zum Schluss altes löschen FaBelegeZusatzkosten
					FaBelegeZusatzkostenData.DeleteBelegZusatzkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa, 
						beleg.Erfassungsart, beleg.GetHandleOrHandleNew(), pos.GetHandleOrHandleNew(),
						istGeloescht: true);
				}


				if (faBelegeAffected.Any())
				{
					FaBelegeBehandeln(man, faBelegeAffected);
				}

				// The error count is checked only when a separate error collection was passed in;
				// when the caller passed the document's own collection, errors found here do not
				// stop the commit.
				if (!ReferenceEquals(errors, beleg.Errors))
				{
					// --- Prüfen ob noch eine Fehlermeldungen vorhanden ist
					if (errors.NumberOfErrors > 0)
						return false;
				}

				// --- ggf. die Transaktion nun committen, wenn mit eigener Transaktion gearbeitet wird.
				if (useOwnTransaction && myTransActive)
				{
					if (man.MainDevice.GenericConnection.PendingRollback)
						throw new OfficeLineException(25020, "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");

					man.MainDevice.GenericConnection.CommitTransaction();
					myTransActive = false;
				}

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				errors.AppendException(ex);
				return false;
			}
			finally
			{
				// Reached on any early return or exception while the own transaction is still
				// open, so the transaction is rolled back unless the commit above cleared the
				// flag.
				if (useOwnTransaction && myTransActive)
					man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}

		/// <summary>
		/// PPS-Kostenrückmeldungen für die neuen FA-Zusatzkosten einer Position erstellen.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="beleg">Beleg</param>
		/// <param name="belegeZusatzkostenNew">Neue FA-Zusatzkosten der Position</param>
		/// <param name="mitarbeiternummer">Mitarbeiternummer des Bearbeiters</param>
		/// <param name="faBelegeAffected">Liste der betroffenen FA-Belege</param>
		/// <param name="errors">Ausgabe der Warnungen und Meldungen.</param>
		private static void CreatePositionRueckmeldungen(Mandant man, Beleg beleg, IList<FaBelegeZusatzkostenItem> belegeZusatzkostenNew,
			string mitarbeiternummer, IList<int> faBelegeAffected, ApplicationStateInfo errors)
		{
			foreach (var zk in belegeZusatzkostenNew)
			{
				// Records whose amount and total in home currency are both zero or null create no
				// feedback entry.
				if (zk.Betrag.GetValueOrDefault() == 0 && zk.GesamtBetragEw.GetValueOrDefault() == 0)
					continue;

				int rueckmeldungId = 0;
				string fehlertext = null;
				try
				{
					// A failure here only becomes a warning on the collection, so it never stops
					// the commit on its own; the cost record then keeps RueckmeldungId zero.
					rueckmeldungId = CreatePpsKostenRueckmeldung(man, beleg.A0Konto, mitarbeiternummer, zk);
				}
				catch (Exception ex)
				{
					TraceLog.LogException(ex);
					fehlertext = ex.Message;
				}

				// The feedback ID is written back onto the cost record so a later save or delete
				// can find and remove this feedback entry.
				if (rueckmeldungId > 0)
				{
					zk.RueckmeldungId = rueckmeldungId;
					FaBelegeZusatzkostenData.Upsert(man, zk);

					if (!faBelegeAffected.Contains(zk.BelId))
						faBelegeAffected.Add(zk.BelId);
				}
				else
				{
					string meldung = string.Format("PPS-Rückmeldung für Kostenart '{0}' zu FA {1} erstellen fehlgeschlagen.", zk.Kostenart, zk.BelId);
					if (!string.IsNullOrWhiteSpace(fehlertext))
						meldung = meldung + " " + fehlertext;

					errors.AppendWarning(25020, meldung);
				}
			}
		}

		/// <summary>
		/// PPS-Rückmeldungen der bisherigen FA-Zusatzkosten einer Position löschen.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="belegeZusatzkostenOld">Bisherige FA-Zusatzkosten der Position</param>
		/// <param name="faBelegeAffected">Liste der betroffenen FA-Belege</param>
		/// <param name="errors">Ausgabe der Warnungen und Meldungen.</param>
		private static void DeletePositionRueckmeldungen(Mandant man, IList<FaBelegeZusatzkostenItem> belegeZusatzkostenOld,
			IList<int> faBelegeAffected, ApplicationStateInfo errors)
		{
			// The pre-filter already skips zero IDs; negative IDs are skipped inside as well, so
			// only positive feedback IDs are deleted.
			belegeZusatzkostenOld.Where(p => p.RueckmeldungId != 0).ForEach(z =>
			{
				if (z.RueckmeldungId <= 0)
					return;

				// A failed delete (entry not found or not deletable) is reported as a warning
				// only, and the production order is not added to the affected list.
				if (DeletePpsRueckmeldung(man, z.RueckmeldungId))
				{
					if (!faBelegeAffected.Contains(z.BelId))
						faBelegeAffected.Add(z.BelId);
				}
				else
				{
					string meldung = string.Format("PPS-Rückmeldung {0} zu FA {1} löschen fehlgeschlagen.", z.RueckmeldungId, z.BelId);
					errors.AppendWarning(25020, meldung);
				}
			});
		}

		/// <summary>
		/// Nach dem Löschen eines Belegs die PPS-Rückmeldungen und FA-Zusatzkosten der Positionen entfernen.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="beleg">Beleg</param>
		/// <param name="useOwnTransaction">Ob der Datensatz in eine Transaktion geschrieben werden soll.</param>
		/// <param name="errors">Ausgabe der Warnungen und Meldungen.</param>
		/// <returns></returns>
		public static bool BelegAfterDelete(Mandant man, Beleg beleg, bool useOwnTransaction, ApplicationStateInfo errors)
		{
			var myTransActive = false;
			try
			{
				if (useOwnTransaction)
				{
					if (man.MainDevice.GenericConnection.PendingRollback)
						throw new OfficeLineException(25020, "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");

					man.MainDevice.GenericConnection.BeginTransaction();
					myTransActive = true;
				}

				IList<int> faBelegeAffected = new List<int>();

				foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
				{
					var belegeZusatzkostenOld = FaBelegeZusatzkostenData.GetBelegZusatzkosten(man,
						ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa,
						beleg.Erfassungsart, beleg.GetHandleOrHandleNew(), pos.GetHandleOrHandleNew(),
						istGeloescht: true);

					if (belegeZusatzkostenOld.Any(p => p.RueckmeldungId == 0))
					{
						var deleteItems = belegeZusatzkostenOld.Where(p => p.RueckmeldungId == 0).ToList();
						deleteItems.ForEach(z =>
						{
							belegeZusatzkostenOld.Remove(z);
						});
					}

					DeletePositionRueckmeldungen(man, belegeZusatzkostenOld, faBelegeAffected, errors);

					FaBelegeZusatzkostenData.DeleteBelegZusatzkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa,
						beleg.Erfassungsart, beleg.GetHandleOrHandleNew(), pos.GetHandleOrHandleNew(),
						istGeloescht: true);
				}

				if (faBelegeAffected.Any())
					FaBelegeBehandeln(man, faBelegeAffected);

				// Unlike the save path, errors are copied into the document's collection and any
				// error at all, including earlier ones there, stops the commit.
				if (!ReferenceEquals(errors, beleg.Errors))
					errors.CopyTo(beleg.Errors);

				if (errors.NumberOfErrors > 0)
					return false;

				// --- ggf. die Transaktion nun committen, wenn mit eigener Transaktion gearbeitet wird.
				if (useOwnTransaction && myTransActive)
				{
					if (man.MainDevice.GenericConnection.PendingRollback)
						throw new OfficeLineException(25020, "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");

					man.MainDevice.GenericConnection.CommitTransaction();
					myTransActive = false;
				}

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				errors.AppendException(ex);
				return false;
			}
			finally
			{
				if (useOwnTransaction && myTransActive)
					man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}

		/// <summary>
		/// Anzahl PPs-Erfassungsitems (Rueckmeldung)
		/// </summary>
		/// <param name="man"></param>
		/// <param name="beleg"></param>
		/// <returns></returns>
		internal static bool HatBelegBelegZuordnungPps(Mandant man, Beleg beleg)
		{
			// Returns true on the first article position with allocation rows; positions without a
			// session ID count as having none.
			foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
			{
				if (HatPositionBelegZuordnungPps(man, pos))
					return true; // beenden
			}

			return false;
		}

		/// <summary>
		/// Anzahl PPs-Erfassungsitems (Rueckmeldung)
		/// </summary>
		/// <param name="man"></param>
		/// <param name="pos"></param>
		/// <returns></returns>
		internal static bool HatPositionBelegZuordnungPps(Mandant man, BelegPosition pos)
		{
			int erfassungId = GetBelegPositionErfassungsId(pos);
			if (erfassungId != 0)
			{
				if (BelegZuordnungPpsData.HatSitzungItems(man, erfassungId))
					return true;
			}

			return false;
		}

		/// <summary>
		/// Nach einem Belege-Datensatz esistieren Prozess -> Update FA Belegzuordnungen
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="beleg">Beleg</param>
		/// <param name="saveMode">Speichermodus</param>
		/// <param name="lockBeleg">Ob eine Sperre gesetzt werden soll. (Für Internal)</param>
		/// <param name="useOwnTransaction">Ob der Datensatz in eine Transaktion geschrieben werden soll.</param>
		/// <param name="errors">Ausgabe der Warnungen und Meldungen.</param>
		/// <returns></returns>
		public static bool SaveBelegZuordnungPps(Mandant man, Beleg beleg, 
			ZkEnum.SaveMode saveMode, bool lockBeleg, bool useOwnTransaction, ApplicationStateInfo errors)
		{
			var myTransActive = false;
			if (errors == null) errors = new ApplicationStateInfo();
			try
			{
				if (useOwnTransaction)
				{
					if (man.MainDevice.GenericConnection.PendingRollback)
						throw new OfficeLineException(25020, "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");

					man.MainDevice.GenericConnection.BeginTransaction();
					myTransActive = true;
				}

				// 1. handle all deleted positions
				foreach (var pos in beleg.PositionenDeleted.Where(p => p.Positionstyp == Positionstyp.Artikel))
				{
					DeleteBelegZuordnungPps(man, pos);
				}

				// 2. in case new positions: crete benmark sitzung and crreate zusatzkosten fa rueckmeldung zuordnung 
				foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
				{
					int benchmarkId = GetBelegPositionErfassungsId(pos);
					if (benchmarkId == 0)
						continue;

					var sitzungItem = BelegZuordnungPpsSitzungData.GetItem(man, benchmarkId);

					// Wenn BelegId and BelPosId noch nicht bekannt, dann Datensatz neu laden.
					if (sitzungItem != null && (sitzungItem.BelId == 0 || sitzungItem.BelPosId == 0))
					{
						// Siztung aktualisieren, wenn id noch nicht bekannt war.
						PrepareBelegPositionErfassungSitzung(man, pos);
					}

					// --- FA-Zusatzkosten-Positionen laden
					var belegeZusatzkostenOld = FaBelegeZusatzkostenData.GetBelegZusatzkosten(man, 
						ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa, 
						beleg.Erfassungsart, beleg.GetHandleOrHandleNew(), pos.GetHandleOrHandleNew(),
						istGeloescht: false);

					// --- delete all unchanged items
					BelegZuordnungPpsData.DeleteEmptyBelegZuordnungPps(man, benchmarkId);

					// --- Beleg Positionen IstDeleted = 1 setzen
					FaBelegeZusatzkostenData.SetDeletedFlagBelegZusatzkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa,
						pos.Erfassungsart, pos.GetBelegHandleOrHandleNew(), pos.GetHandleOrHandleNew());

					// --- aktuelle Zuordnungszeilen des Brancmarksitzung laden
					var itemsSitzung = BelegZuordnungPpsData.GetSitzungItems(man, benchmarkId).ToList();

					// --- delete all unchanged items
					if (itemsSitzung.Any(p => p.BetragNeu.GetValueOrDefault() == 0))
					{
						var deleteItems = itemsSitzung.Where(p => p.BetragNeu.GetValueOrDefault() == 0).ToList();
						deleteItems.ForEach(z =>
						{
							itemsSitzung.Remove(z);
						});
					}

					// Kopiervorgang -> Buchung neuer Eintrag mit BetragGebucht setzen;
					if (itemsSitzung.Any())
					{
						BelegZuordnungPpsSitzungItem sitzung = BelegZuordnungPpsSitzungData.GetItem(man, benchmarkId);

						var zkRefQuelle = new ZusatzkostenReferenz();
						BelegReferenzenHelper.FillZusatzkostenReferenz(man, zkRefQuelle, pos);

						foreach (var zk in itemsSitzung)
						{
							var betragNeu = zk.BetragNeu;
							if (betragNeu == 0)
								continue;

							var zkItem = CreateZusatzkostenItem(sitzung, zk, zkRefQuelle);

							FaBelegeZusatzkostenData.Upsert(man, zkItem);

							// ein neuer Eintrag wird gebucht.
							zk.BetragGebucht = zk.BetragNeu;
							BelegZuordnungPpsData.Save(man, zk);
						}
					}
				} // next foreach

				// --- prüfen ob Fehlermeldungen vorhanden sind.
				if (errors.NumberOfErrors > 0)
				{
					return false;
				}

				// --- ggf. die Transaktion nun committen, wenn mit eigener Transaktion gearbeitet wird.
				if (useOwnTransaction && myTransActive)
				{
					if (man.MainDevice.GenericConnection.PendingRollback)
						throw new OfficeLineException(25020, "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");

					man.MainDevice.GenericConnection.CommitTransaction();
					myTransActive = false;
				}

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				errors.AppendException(ex);
				return false;
			}
			finally
			{
				if (useOwnTransaction && myTransActive) man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}


		/// <summary>
		/// Zuordungungsdaten zu Beleg und Belegposition löschen
		/// </summary>
		/// <param name="man"></param>
		/// <param name="pos"></param>
		internal static void DeleteBelegZuordnungPps(Mandant man, BelegPosition pos)
		{
			try
			{
				var belegeZusatzkosten = FaBelegeZusatzkostenData.GetBelegZusatzkosten(man, 
					ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa, 
					pos.Erfassungsart, pos.GetBelegHandleOrHandleNew(), pos.GetHandleOrHandleNew(), 
					istGeloescht: false);

				if (!belegeZusatzkosten.Any()) return;

				FaBelegeZusatzkostenData.SetDeletedFlagBelegZusatzkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa,
					pos.Erfassungsart, pos.GetBelegHandleOrHandleNew(), pos.GetHandleOrHandleNew());
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Behandlung der betroffenen Fertigungsaufträge.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="faBelegeAffected">Liste der FERTIGUNGSBELEGE.BELID.</param>
		internal static void FaBelegeBehandeln(Mandant man, IList<int> faBelegeAffected)
		{
			try
			{
				// Only the empty-list check is made here; no further handling of the affected
				// production orders follows.
				if (!faBelegeAffected.Any()) return;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Datenzeile erstellen für Zusatzkosten-Zuordnung FA-Zuordnung PPS
		/// </summary>
		/// <param name="man">Mandantsobjekt</param>
		/// <param name="sitzungItem">Erfassungssitzung-Datenzeile</param>
		/// <param name="belegeZusatzkosten">BelegeZusatzkosten-Datenzeile</param>
		/// <returns></returns>
		private static BelegZuordnungPpsItem CreateBelegZuordnungPpsItem(Mandant man,
			BelegZuordnungPpsSitzungItem sitzungItem, FaBelegeZusatzkostenItem belegeZusatzkosten)
		{
			if (sitzungItem == null) throw new ArgumentNullException(nameof(sitzungItem));

			var belegZuordnung = new BelegZuordnungPpsItem
			{
				Mandant = sitzungItem.Mandant,
				ErfassungsId = sitzungItem.Sitzung,
				BetragNks = sitzungItem.EwNks,							// from Benchmarksitzung
				BelId = belegeZusatzkosten.BelId,
				BetragGebucht = belegeZusatzkosten.Betrag,				// from FaBelegeZusatzkosten
				BetragNeu = belegeZusatzkosten.Betrag,					// from FaBelegeZusatzkosten
				Kostenart = belegeZusatzkosten.Kostenart,				// from FaBelegeZusatzkosten
				KostenartBezeichnung = belegeZusatzkosten.Bezeichnung	// from FaBelegeZusatzkosten
			};

			// Fertigungsbeleg-Zeile laden
			PpsFaBelegeItem piFaBeleg = man.MainDevice.Entities.PpsFaBelege.GetItem(belegZuordnung.BelId, man.Id, true);
			if (piFaBeleg != null)
			{
				belegZuordnung.Artikelnummer = piFaBeleg.ArtikelnummerValue;
				belegZuordnung.AuspraegungId = piFaBeleg.AuspraegungIDValue;
				belegZuordnung.Bezeichnung1 = piFaBeleg.Bezeichnung1;
				belegZuordnung.Bezeichnung2 = piFaBeleg.Bezeichnung2;
				belegZuordnung.Matchcode = piFaBeleg.Matchcode;
				belegZuordnung.Variante = piFaBeleg.VarianteValue;
				belegZuordnung.Zusatztext = piFaBeleg.ZusatztextValue;

				// The additional text is cut to 250 characters, for example to a field of that
				// length.
				if (!string.IsNullOrWhiteSpace(belegZuordnung.Zusatztext) && belegZuordnung.Zusatztext.Length > 250)
					belegZuordnung.Zusatztext = belegZuordnung.Zusatztext.Substring(0, 250);

				belegZuordnung.FaIstBeendet = piFaBeleg.IstBeendet;
			}

			// Variantentext laden
			if (belegZuordnung.AuspraegungId != 0)
			{
				VariantenAnzeigeTexteItem vatItem = man.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(belegZuordnung.AuspraegungId, man.Id);
				if (vatItem != null)
					belegZuordnung.VariantenText = vatItem.AuspraegungTextValue;
			}

			// Kostenart laden
			if (string.IsNullOrEmpty(belegZuordnung.KostenartBezeichnung))
			{
				ZusatzkostenArtItem zkArt = ZusatzkostenArtItemData.Get(man, belegZuordnung.Kostenart);
				if (zkArt != null)
					belegZuordnung.KostenartBezeichnung = zkArt.Bezeichnung;
			}

			return belegZuordnung;
		}

		/// <summary>
		/// FaBelegeZusatzkosten von BelegZuordnungPpsItem erstellen.
		/// </summary>
		/// <param name="sitzungItem">Erfassungssitzung-Datenzeile</param>
		/// <param name="belegZuordnung">BelegZuordnungPpsItem</param>
		/// <param name="zkRefQuelle">Zusatzkosten-Referenz von Belegzeile</param>
		private static FaBelegeZusatzkostenItem CreateZusatzkostenItem(BelegZuordnungPpsSitzungItem sitzungItem, BelegZuordnungPpsItem belegZuordnung, ZusatzkostenReferenz zkRefQuelle)
		{
			if (sitzungItem == null) throw new ArgumentNullException(nameof(sitzungItem));
			if (belegZuordnung == null) throw new ArgumentNullException(nameof(belegZuordnung));
			if (zkRefQuelle == null) throw new ArgumentNullException(nameof(zkRefQuelle));

			var zusatzkosten = new FaBelegeZusatzkostenItem
			{
				Mandant = sitzungItem.Mandant, // vom Aufrufer übergeben werden
				BelId = belegZuordnung.BelId,
				Kostenart = belegZuordnung.Kostenart,
				Bezeichnung = belegZuordnung.KostenartBezeichnung,
				Zuordnungsart = ZkEnum.ZusatzkostenZuordnungsarten.BelegZuFa,
				ReferenzTyp = zkRefQuelle.ReferenzTyp,
				ReferenzBelId = zkRefQuelle.ReferenzBelId,
				ReferenzBelPosId = zkRefQuelle.ReferenzBelPosId,
				ReferenzBelegnummer = zkRefQuelle.ReferenzBelegnummer,
				ReferenzText = zkRefQuelle.ReferenzText,
				ReferenzId = belegZuordnung.Id,
				IstManuell = true
			};

			// The new amount is used both as the amount and as the total in home currency, with
			// the total flagged as entered manually.
			zusatzkosten.Betrag = belegZuordnung.BetragNeu;
			zusatzkosten.GesamtBetragEw = belegZuordnung.BetragNeu;
			zusatzkosten.IstGesamtBetragManuell = true;

			return zusatzkosten;
		}

		/// <summary>
		/// PPS-Kostenrückmeldung für Fertigungsauftrag erstellen. 
		/// </summary>
		/// <param name="man">Mandantsobjekt</param>
		/// <param name="lieferantKonto">A0-Stammkonto vom Belegkopf.</param>
		/// <param name="mitarbeiternummer">Mitarbeiter- oder Bearbeiternummer aus Beleg [BEARBEITER.ISTMITARBEITER]</param>
		/// <param name="belegeZusatzkostenItem">BelegeZusatzkostenItem</param>
		/// <returns>PPSRUECKMELDUNG.ID</returns>
		private static int CreatePpsKostenRueckmeldung(Mandant man, string lieferantKonto, string mitarbeiternummer, FaBelegeZusatzkostenItem belegeZusatzkostenItem)
		{
			// Without the supplier account no feedback entry is created; the exception becomes a
			// warning in CreatePositionRueckmeldungen.
			if (string.IsNullOrWhiteSpace(lieferantKonto)) throw new ArgumentNullException(nameof(lieferantKonto));

			try
			{
				var rm = RueckmeldungProvider.CreateRueckmeldung(man, belegeZusatzkostenItem.BelId, (short)Rueckmeldungtyp.ExterneBearbeitung);
				if (rm == null)
				{
					throw new ApplicationException(string.Format(Properties.Resources.ErrKostenRueckmeldungErzeugen_X0, ""));
				}

				// Quantity one with unit price and total taken from the cost record books the cost
				// as a single lump sum on the production order.
				if (!DateTimeHelper.IsValidDateTime(rm.DatumErstellt)) rm.DatumErstellt = System.DateTime.Today;
				rm.Menge = System.Decimal.One;
				rm.EinzelpreisIst = belegeZusatzkostenItem.Betrag.GetValueOrDefault();
				rm.GesamtpreisIst = belegeZusatzkostenItem.GesamtBetragEw.GetValueOrDefault();
				// The clerk's number is set only when the newly created feedback entry has none.
				if (string.IsNullOrEmpty(rm.Mitarbeiternummer)) rm.Mitarbeiternummer = mitarbeiternummer;
				rm.LieferantKonto = lieferantKonto;
				rm.Zusatztext = belegeZusatzkostenItem.Kostenart + " " + belegeZusatzkostenItem.Bezeichnung;
				rm.MitPausenAbzugArbeitsplatz = false;
				rm.MitPausenabzug = false;

				if (!rm.Save(false, false, false))
				{
					throw new ApplicationException(string.Format(Properties.Resources.ErrKostenRueckmeldungErzeugen_X0, rm.Errors.GetDescriptionSummary()));
				}

				return rm.RueckmeldungsHandle;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Returns false when the feedback entry cannot be loaded or the delete fails; exceptions
		/// are logged and passed on to the caller.
		/// </summary>
		private static bool DeletePpsRueckmeldung(Mandant man, int rueckmeldungId)
		{
			try
			{
				var rm = new Rueckmeldung();
				rm.Init(man);
				if (rm.Load(rueckmeldungId, 0))
				{
					return rm.Delete(false, false);
				}

				return false;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}
	}
}
