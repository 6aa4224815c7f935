/*
 * Builds, saves and queries production-order feedback records (Rueckmeldung) against an order (FA
 * document) and its positions. The CreateRueckmeldung overloads fill one record from an article, a
 * variant and a quantity. The internal Create…(…GesamtFm) builders derive operation, material,
 * offcut, subcontracting and finished-goods records for a total completion. They size each record
 * from quantities already reported, which the GetGemeldeteMenge queries sum over records with
 * BatchID 0. A builder tags each record with its causing position through a Garritix property.
 * SaveRueckmeldungen later resolves the order and position handles from that property and saves
 * the whole list in one transaction, rolling back on any failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Wawi.Utilities;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.Kapazitaetsplanung;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Pps.Tool;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using belnetor.Sage100.Integration.Pps.Properties;
using Microsoft.CSharp.RuntimeBinder;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using belnetor.Shared.Data.Data;
using Mathematic = Renlarex.OfficeLine.Shared.Mathematic;

namespace belnetor.Sage100.Integration.Pps;

public static class RueckmeldungProvider
{
	public const string GarritixPropertyFaBelegName = "belnetorVerursacherBeleg";

	/// <summary>
	/// Key under which SetVerursacherBelegPosition stores the causing BelegPosition object, so that
	/// UpdateVerursacherIds can read its handles after the order has been saved.
	/// </summary>
	public const string GarritixPropertyFaBelegPositionName = "belnetorVerursacherBelegPosition";

	/// <summary>
	/// Returns the storage place for a record. For in-house work it is the record's own
	/// LagerplatzHandle. For subcontracting it is looked up through the order's FF position.
	/// </summary>
	public static int GetLagerplatzForRueckmeldung(Mandant man, Rueckmeldung rm, bool istFremdfertigung)
	{
		if (!istFremdfertigung)
		{
			return rm.LagerplatzHandle;
		}
		// Reads the Fremdfertiger of the order's FF position. No ORDER BY is given, so with
		// several FF positions the value comes from whichever row the query returns first.
		string sqlCommand = "select Fremdfertiger from ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted) where Mandant = @mandant AND BelID = @belId AND RessourceTyp = @ressTyp";
		var parameter = new { mandant = man.Id, belId = rm.BelegHandle, ressTyp = "FF" };
		string text = man.MainDevice.ExecuteScalar<string>(sqlCommand, parameter);
		// The Fremdfertiger text is used as a Lagerkennung to find the PlatzID of the matching
		// storage place for this Mandant.
		sqlCommand = "select PlatzID from ELBELORLagerplaetze WITH (ReadUnCommitted) where Mandant = @mandant and Lagerkennung = @lagerkennung";
		return man.MainDevice.ExecuteScalar<int>(sqlCommand, new
		{
			mandant = man.Id,
			lagerkennung = text
		});
	}

	/// <summary>
	/// Moves the loss (Schwund) of a material position into the record. The record's good quantity
	/// keeps the reported amount and the loss is added to the total quantity.
	/// </summary>
	public static void CalculateSchwundMenge(Mandant man, Rueckmeldung rm, BelegPosition faBelPos)
	{
		// Only type 2 records that already carry a position handle get a loss. All others are left
		// untouched.
		if (rm.RueckmeldungTyp != 2 || rm.BelegPositionsHandle == 0)
		{
			return;
		}
		string text = faBelPos?.Schwundart;
		decimal? schwund = faBelPos?.Schwund;
		// Without a position object, Schwund and Schwundart come from the database. If no row
		// matches, both stay null and SchwundMenge ends at 0.
		if (faBelPos == null)
		{
			string sqlCommand = "SELECT Schwund, Schwundart FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted) where Mandant = @mandant and BelPosID = @belPosId";
			dynamic row = man.MainDevice.QueryFirstOrDefault<dynamic>(sqlCommand, new
			{
				mandant = man.Id,
				belPosId = rm.BelegPositionsHandle
			});
			schwund = ((row == null) ? ((decimal?)null) : row.Schwund);
			text = ((row == null) ? null : row.Schwundart);
		}
		// With Schwundart "%", Schwund is a percentage of Menge. Any other Schwundart takes
		// Schwund as an absolute amount. Example: Menge 200 and Schwund 5 give 200 / 100 × 5 = 10.
		if (text == "%")
		{
			decimal? num = (schwund = rm.Menge / 100m * schwund.GetValueOrDefault());
			// The percentage result is rounded to the record's stock decimals (NksLager) before it
			// is stored.
			schwund = CommonTools.RoundLagerbestand(num.GetValueOrDefault(), rm.NksLager);
		}
		rm.SchwundMenge = schwund.GetValueOrDefault();
		// With any non-zero Menge this branch runs. MengeGut takes the current Menge and the loss
		// is added on top, so Menge 200 with a loss of 10 ends as MengeGut 200 and Menge 210. A
		// second run on the same record would add the loss again.
		if (rm.Menge - rm.SchwundMenge != rm.MengeGut || rm.Menge != 0m)
		{
			rm.MengeGut = rm.Menge;
			rm.Menge += rm.SchwundMenge;
		}
	}

	/// <summary>
	/// Convenience overload that rejects a zero base quantity.
	/// </summary>
	public static Rueckmeldung CreateRueckmeldung(Mandant man, Beleg faBeleg, short rueckmeldungTyp, ArtikelItem artikel, ArtikelVariantItem variant, MengePositionItem menge)
	{
		return CreateRueckmeldung(man, faBeleg, rueckmeldungTyp, artikel, variant, menge, nullMengeAllowed: false);
	}

	/// <summary>
	/// Delegates with the order's handle, then attaches the order object itself. UpdateBelegHandle
	/// later reads the final handle from it when saving, which allows the order to be unsaved at
	/// this point.
	/// </summary>
	public static Rueckmeldung CreateRueckmeldung(Mandant man, Beleg faBeleg, short rueckmeldungTyp, ArtikelItem artikel, ArtikelVariantItem variant, MengePositionItem menge, bool nullMengeAllowed)
	{
		Rueckmeldung rueckmeldung = CreateRueckmeldung(man, faBeleg.BelegHandle, rueckmeldungTyp, artikel, variant, menge, nullMengeAllowed);
		if (rueckmeldung == null)
		{
			return null;
		}
		rueckmeldung.SetFaBeleg(faBeleg);
		return rueckmeldung;
	}

	/// <summary>
	/// Header-only overload. It passes empty article and variant items and a null quantity, so it
	/// yields null for types 2, 7 and 6 and a bare record for any other type.
	/// </summary>
	public static Rueckmeldung CreateRueckmeldung(Mandant man, int faBelId, short rueckmeldungTyp)
	{
		return CreateRueckmeldung(man, faBelId, rueckmeldungTyp, nullMengeAllowed: false);
	}

	public static Rueckmeldung CreateRueckmeldung(Mandant man, int faBelId, short rueckmeldungTyp, bool nullMengeAllowed)
	{
		return CreateRueckmeldung(man, faBelId, rueckmeldungTyp, new ArtikelItem(), new ArtikelVariantItem(), null, nullMengeAllowed);
	}

	public static Rueckmeldung CreateRueckmeldung(Mandant man, int faBelId, short rueckmeldungTyp, ArtikelItem artikel, ArtikelVariantItem variant, MengePositionItem menge)
	{
		return CreateRueckmeldung(man, faBelId, rueckmeldungTyp, artikel, variant, menge, nullMengeAllowed: false);
	}

	/// <summary>
	/// Core builder. It needs a PPS licence. It fills the header fields for every type, and for
	/// types 2, 7 and 6 it also fills the position, the article, a single storage position, prices
	/// and the split data. It returns null when those types lack a usable quantity.
	/// </summary>
	public static Rueckmeldung CreateRueckmeldung(Mandant man, int faBelId, short rueckmeldungTyp, ArtikelItem artikel, ArtikelVariantItem variant, MengePositionItem menge, bool nullMengeAllowed)
	{
		if (!PpsDataFunctions.LicenseAvailable(man))
		{
			throw new OfficeLineException(Resources.ErrorsPPSNotLicensed);
		}
		// Only these three types carry article, quantity and storage data. Every other type
		// returns right after the header is set.
		short[] array = new short[3] { 2, 7, 6 };
		Rueckmeldung rueckmeldung = new Rueckmeldung();
		rueckmeldung.Init(man);
		rueckmeldung.RueckmeldungsHandle = 0;
		rueckmeldung.RueckmeldungTyp = rueckmeldungTyp;
		rueckmeldung.BelegHandle = faBelId;
		rueckmeldung.Mitarbeiternummer = man.GetMitarbeiternummer();
		rueckmeldung.MandantenJahr = DateFunctions.ManJahr;
		rueckmeldung.DatumZeitStart = DateTime.Now;
		rueckmeldung.DatumZeitEnde = DateTime.Now;
		if (!array.Contains(rueckmeldungTyp))
		{
			return rueckmeldung;
		}
		// The position is looked up from the order, article number, variant and type only when a
		// positive order handle is given and no position is set yet. A failed lookup leaves 0.
		if (faBelId > 0 && rueckmeldung.BelegPositionsHandle == 0)
		{
			rueckmeldung.BelegPositionsHandle = PpsDataFunctions.GetBelegPositionsHandle(man, faBelId, artikel.Artikelnummer, variant.AuspraegungID, rueckmeldungTyp) ?? 0;
		}
		// A missing quantity, or a zero base quantity when nullMengeAllowed is false, discards the
		// record with null, even though the position lookup above already ran.
		if (menge == null || (menge.MengeBasis == 0m && !nullMengeAllowed))
		{
			return null;
		}
		rueckmeldung.Artikelnummer = artikel.Artikelnummer;
		rueckmeldung.AuspraegungsHandle = variant.AuspraegungID;
		rueckmeldung.LagerplatzHandle = menge.LagerPlatzId;
		// A stock-managed article must have a storage place. A zero place id throws with the
		// message formatted with 0.
		if (artikel.Lagerfuehrung && rueckmeldung.LagerplatzHandle == 0)
		{
			throw new InvalidOperationException(string.Format(Resources.ErrorInvalidLagerplatz, 0));
		}
		LagerPosition lagerPosition = menge.ToLagerPosition();
		// The storage position's Menge is recomputed from its base quantity into the article's
		// stock unit (Lagereinheit). Both MengeGut and Menge are taken from this converted value.
		lagerPosition.Menge = new MengenCalculator(artikel).GetMenge(lagerPosition.MengeBasis, ArtikelMengenart.Lagereinheit);
		// Empty batch and serial-number collections are supplied so that later code can work with
		// a non-null collection.
		if (lagerPosition.ChargenCollection == null)
		{
			lagerPosition.ChargenCollection = new ChargenEintragCollection();
		}
		if (lagerPosition.SeriennummernEintraege == null)
		{
			lagerPosition.SeriennummernEintraege = new SeriennummernEintragCollection();
		}
		rueckmeldung.Lagerplaetze = new LagerPositionCollection { lagerPosition };
		rueckmeldung.MengeGut = lagerPosition.Menge;
		rueckmeldung.Menge = rueckmeldung.MengeGut;
		// The actual unit price is looked up for the record's type, article and variant. The total
		// price is then derived from Menge and that unit price.
		rueckmeldung.EinzelpreisIst = BasicFunctions.RessourceEinzelPreis(man, rueckmeldung.RueckmeldungTyp, rueckmeldung.Artikelnummer, 0, rueckmeldung.AuspraegungsHandle);
		rueckmeldung.GesamtpreisIst = BasicFunctions.RessourceGesamtPreis(rueckmeldung.Menge, rueckmeldung.EinzelpreisIst);
		CreateRueckmeldungSplit(man, rueckmeldung, lagerPosition, artikel, variant);
		// Type 6 records receive a batch id drawn from the "abaGesamtRmBatchId" counter through
		// GetAbaTan. GetRueckmeldungenByBatchId can later reload them by that id.
		if (rueckmeldungTyp == 6)
		{
			rueckmeldung.SetBatchId(man, man.MainDevice.GetAbaTan(man.Id, null, "abaGesamtRmBatchId"));
		}
		return rueckmeldung;
	}

	/// <summary>
	/// Attaches split data to type 6 records whose article and variant are set up as a split
	/// article. Any other record passes through unchanged.
	/// </summary>
	private static void CreateRueckmeldungSplit(Mandant man, Rueckmeldung rm, LagerPosition lagerPos, ArtikelItem artikel, ArtikelVariantItem variant)
	{
		if (rm.RueckmeldungTyp != 6)
		{
			return;
		}
		bool isArtikelSplit = PpsDataFunctions.IsArtikelSplit(man, artikel.Artikelnummer, variant.AuspraegungID);
		if (!isArtikelSplit)
		{
			return;
		}
		Split split = new Split(man)
		{
			Artikelnummer = rm.Artikelnummer,
			AuspraegungsHandle = rm.AuspraegungsHandle
		};
		// SplitDatenRead loads the split definition for the article and variant set on the Split
		// object just above.
		split.SplitDatenRead();
		// Only split positions of the same article and variant get the record's quantity and
		// storage positions. The batch and serial flags are set when Chargenpflicht or
		// Nachweispflicht equals 3, with missing values treated as 0.
		foreach (SplitPosition item in from s in split.Positionen.Values
			where s.Artikelnummer == artikel.Artikelnummer && s.AuspraegungsHandle == variant.AuspraegungID
			select s)
		{
			item.Menge = rm.Menge;
			item.Lagerplaetze = rm.Lagerplaetze?.Clone();
			item.HatChargen = artikel.Chargenpflicht.GetValueOrDefault() == 3;
			item.HatSeriennummer = artikel.Nachweispflicht.GetValueOrDefault() == 3;
		}
		// The split's total quantity matches the record's Menge, which keeps it in line with the
		// matching positions set above.
		split.Gesamtmenge = rm.Menge;
		rm.Split = split;
	}

	/// <summary>
	/// Saves all records as one unit. Any failing record aborts the whole list.
	/// </summary>
	public static void SaveRueckmeldungen(Mandant man, List<Rueckmeldung> rueckmeldungen)
	{
		bool flag = false;
		try
		{
			// The flag becomes true only after BeginTransaction succeeds and false only after the
			// commit. The finally block therefore rolls back exactly when a transaction is open
			// and not yet committed.
			man.MainDevice.GenericConnection.BeginTransaction();
			flag = true;
			int num = 0;
			foreach (Rueckmeldung rueckmeldung in rueckmeldungen)
			{
				num++;
				DateTime now = DateTime.Now;
				// Each record is timed, and the duration is written with Debug.Print, which only
				// has an effect in builds that define DEBUG.
				SaveRueckmeldung(man, rueckmeldung);
				TimeSpan timeSpan = DateTime.Now.Subtract(now);
				System.Diagnostics.Debug.Print($"RM {num}: Total Duration: {timeSpan.TotalMilliseconds}");
			}
			man.MainDevice.GenericConnection.CommitTransaction();
			flag = false;
			TraceLog.LogVerbose($"Methode '{System.Reflection.MethodBase.GetCurrentMethod()?.Name}': {rueckmeldungen.Count} Rückmeldungen gespeichert.");
		}
		catch (Exception ex)
		{
			// The exception message is logged and the exception rethrown unchanged. The rollback
			// happens in finally.
			TraceLog.LogError(ex.Message);
			throw;
		}
		finally
		{
			if (flag)
			{
				man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}
	}

	/// <summary>
	/// Resolves the order and position handles before Save, because records built against an
	/// unsaved order carry no handles yet.
	/// </summary>
	private static void SaveRueckmeldung(Mandant man, Rueckmeldung rueckmeldung)
	{
		UpdateVerursacherIds(man, rueckmeldung);
		// A failed Save throws error 5006 with the record's collected error descriptions, or an
		// empty text when there are none. This aborts the surrounding transaction.
		if (!rueckmeldung.Save(false, true, false))
		{
			throw new RueckmeldungGesamtOfficeLineException(5006, (rueckmeldung.Errors.Any() ? rueckmeldung.Errors.GetDescriptionSummary() : ""));
		}
		// A storage job created by Save is persisted afterwards with SaveJobBenutzerFix.
		if (rueckmeldung.LagerJob != null)
		{
			rueckmeldung.LagerJob.SaveJobBenutzerFix(man);
		}
	}

	/// <summary>
	/// Loads every record whose USER_BatchId is one of the given ids, ordered by RueckmeldungID.
	/// The DISTINCT keeps each pair of record id and batch id once.
	/// </summary>
	public static List<Rueckmeldung> GetRueckmeldungenByBatchId(Mandant man, int[] batchIds)
	{
		string sqlCommand = "select distinct RueckmeldungID, BatchID from abaPpsRueckmeldungenUserFields with(readuncommitted) where Mandant = @mandant and USER_BatchId IN @batchIds order by RueckmeldungID ";
		IEnumerable<RueckmeldungKey> enumerable = man.MainDevice.Query<RueckmeldungKey>(sqlCommand, new
		{
			mandant = man.Id,
			batchIds = batchIds
		}, buffered: true);
		List<Rueckmeldung> list = new List<Rueckmeldung>();
		foreach (RueckmeldungKey item in enumerable)
		{
			Rueckmeldung rueckmeldung = new Rueckmeldung();
			rueckmeldung.Init(man);
			// Records whose Load returns false are dropped from the result without an error.
			if (rueckmeldung.Load(item.RueckmeldungID, item.BatchID))
			{
				list.Add(rueckmeldung);
			}
		}
		return list;
	}

	/// <summary>
	/// Returns the latest start time among the order's records of the given type with BatchID 0. A
	/// null start is ranked and returned as the server's current time.
	/// </summary>
	public static DateTime GetRueckmeldungDatum(Mandant man, int faBelId, short rueckmeldungsTyp)
	{
		string sqlCommand = "SELECT top 1 isnull(DatumZeitStart, GetDate()) FROM ELBELORPpsRueckmeldungen r with (readuncommitted)  WHERE r.Mandant = @Mandant AND r.BelId = @FaBelId AND r.BatchID = 0 AND r.Typ = @Typ order by isnull(DatumZeitStart, GetDate()) desc";
		return man.MainDevice.ExecuteScalar<DateTime>(sqlCommand, new
		{
			Mandant = man.Id,
			FaBelId = faBelId,
			Typ = rueckmeldungsTyp
		});
	}

	/// <summary>
	/// Sums Menge of the order position's records of one type, counting only rows with BatchID 0.
	/// Records whose ids are in the ignore list are left out, which keeps records of the current
	/// run from counting themselves.
	/// </summary>
	public static decimal? GetGemeldeteMenge(Mandant man, int faBelId, int faBelPosId, short rueckmeldungsTyp, int[] rueckmeldungIdsIgnore)
	{
		string text = "SELECT Sum(Menge) Menge FROM ELBELORPpsRueckmeldungen r with (readuncommitted)  WHERE r.Mandant = @Mandant AND r.BelId = @FaBelId AND r.BatchID = 0 AND r.Typ = @Typ AND r.BelPosID = @FaBelPosId";
		// The NOT IN filter is appended only when there are ids to exclude. A null or empty list
		// adds nothing.
		if (rueckmeldungIdsIgnore?.Length > 0)
		{
			text += " AND r.RueckmeldungId NOT IN @RueckmeldungIdsIgnore";
		}
		return man.MainDevice.ExecuteScalar<decimal>(text, new
		{
			Mandant = man.Id,
			FaBelId = faBelId,
			FaBelPosId = faBelPosId,
			Typ = rueckmeldungsTyp,
			RueckmeldungIdsIgnore = rueckmeldungIdsIgnore
		});
	}

	/// <summary>
	/// Same sum, limited to one capture type. The LEFT JOIN with ISNULL counts a record with no
	/// user-field row as capture type 0.
	/// </summary>
	public static decimal? GetGemeldeteMenge(Mandant man, int faBelId, int faBelPosId, short rueckmeldungsTyp, RmErfassungsTyp erfassungsTyp, int[] rueckmeldungIdsIgnore)
	{
		string text = "SELECT Sum(r.Menge) Menge FROM ELBELORPpsRueckmeldungen r with (readuncommitted) LEFT JOIN abaPpsRueckmeldungenUserFields ru with (readuncommitted)  ON r.Mandant = ru.Mandant AND r.RueckmeldungId = ru.RueckmeldungId WHERE r.Mandant = @Mandant AND r.BelId = @FaBelId AND r.BatchID = 0 AND r.Typ = @Typ AND r.BelPosID = @FaBelPosId AND ISNULL(ru.USER_ErfassungsTyp, 0) = @ErfassungsTyp";
		if (rueckmeldungIdsIgnore?.Length > 0)
		{
			text += " AND r.RueckmeldungId NOT IN @RueckmeldungIdsIgnore";
		}
		var param = new
		{
			Mandant = man.Id,
			FaBelId = faBelId,
			FaBelPosId = faBelPosId,
			Typ = rueckmeldungsTyp,
			ErfassungsTyp = (short)erfassungsTyp,
			RueckmeldungIdsIgnore = rueckmeldungIdsIgnore
		};
		return man.MainDevice.ExecuteScalar<decimal>(text, param);
	}

	/// <summary>
	/// Sums type 6 records booked with no position (BelPosID 0) for the given offcut article and
	/// variant. The type is fixed at 6 regardless of any argument.
	/// </summary>
	public static decimal? GetGemeldeteMengeFmVerschnitt(Mandant man, int faBelId, string verschnittArtikel, int verschnittAuspraegungId, int[] rueckmeldungIdsIgnore)
	{
		string text = "SELECT Sum(r.Menge) Menge FROM ELBELORPpsRueckmeldungen r with (readuncommitted)  WHERE r.Mandant = @Mandant AND r.BelId = @FaBelId AND r.BatchID = 0 AND r.Typ = @Typ AND r.BelPosID = 0 AND r.Artikelnummer = @VerschnittArtikel AND r.AuspraegungID = @VerschnittAuspraegungId";
		if (rueckmeldungIdsIgnore?.Length > 0)
		{
			text += " AND r.RueckmeldungId NOT IN @RueckmeldungIdsIgnore";
		}
		var param = new
		{
			Mandant = man.Id,
			FaBelId = faBelId,
			Typ = (short)6,
			VerschnittArtikel = verschnittArtikel,
			VerschnittAuspraegungId = verschnittAuspraegungId,
			RueckmeldungIdsIgnore = rueckmeldungIdsIgnore
		};
		return man.MainDevice.ExecuteScalar<decimal>(text, param);
	}

	/// <summary>
	/// Sums only records whose user field USER_IstRuesten is non-zero. A missing user-field row
	/// counts as 0 and is excluded.
	/// </summary>
	public static decimal? GetGemeldeteMengeGeruestet(Mandant man, int faBelId, int faBelPosId, short rueckmeldungsTyp, int[] rueckmeldungIdsIgnore, RmErfassungsTyp? erfassungsTyp = null)
	{
		string text = "SELECT Sum(Menge) Menge FROM ELBELORPpsRueckmeldungen r with (readuncommitted) LEFT JOIN abaPpsRueckmeldungenUserFields ru with (readuncommitted)  ON r.Mandant = ru.Mandant AND r.RueckmeldungId = ru.RueckmeldungId WHERE r.Mandant = @Mandant AND r.BelId = @FaBelId AND r.BatchID = 0 AND r.Typ = @Typ AND r.BelPosID = @FaBelPosId AND ISNULL(ru.USER_IstRuesten, 0) != 0";
		// The capture-type filter is added only when a type is given. Otherwise the ErfassungsTyp
		// parameter is still passed as 0 but is not referenced by the SQL.
		if (erfassungsTyp.HasValue)
		{
			text += " AND ISNULL(ru.USER_ErfassungsTyp, 0) = @ErfassungsTyp";
		}
		if (rueckmeldungIdsIgnore?.Length > 0)
		{
			text += " AND r.RueckmeldungId NOT IN @RueckmeldungIdsIgnore";
		}
		var param = new
		{
			Mandant = man.Id,
			FaBelId = faBelId,
			FaBelPosId = faBelPosId,
			Typ = rueckmeldungsTyp,
			ErfassungsTyp = (short)erfassungsTyp.GetValueOrDefault(),
			RueckmeldungIdsIgnore = rueckmeldungIdsIgnore
		};
		return man.MainDevice.ExecuteScalar<decimal>(text, param);
	}

	/// <summary>
	/// Same pattern as GetGemeldeteMengeGeruestet, filtering on USER_IstZusatzVerbrauch instead of
	/// USER_IstRuesten.
	/// </summary>
	public static decimal? GetGemeldeteMengeZusatzverbrauch(Mandant man, int faBelId, int faBelPosId, short rueckmeldungsTyp, int[] rueckmeldungIdsIgnore, RmErfassungsTyp? erfassungsTyp = null)
	{
		string text = "SELECT Sum(Menge) Menge FROM ELBELORPpsRueckmeldungen r with (readuncommitted) LEFT JOIN abaPpsRueckmeldungenUserFields ru with (readuncommitted)  ON r.Mandant = ru.Mandant AND r.RueckmeldungId = ru.RueckmeldungId WHERE r.Mandant = @Mandant AND r.BelId = @FaBelId AND r.BatchID = 0 AND r.Typ = @Typ AND r.BelPosID = @FaBelPosId AND ISNULL(ru.USER_IstZusatzVerbrauch, 0) != 0";
		if (erfassungsTyp.HasValue)
		{
			text += " AND ISNULL(ru.USER_ErfassungsTyp, 0) = @ErfassungsTyp";
		}
		if (rueckmeldungIdsIgnore?.Length > 0)
		{
			text += " AND r.RueckmeldungId NOT IN @RueckmeldungIdsIgnore";
		}
		var param = new
		{
			Mandant = man.Id,
			FaBelId = faBelId,
			FaBelPosId = faBelPosId,
			Typ = rueckmeldungsTyp,
			ErfassungsTyp = (short)erfassungsTyp.GetValueOrDefault(),
			RueckmeldungIdsIgnore = rueckmeldungIdsIgnore
		};
		return man.MainDevice.ExecuteScalar<decimal>(text, param);
	}

	/// <summary>
	/// Lists the batches from the order's type 2 records whose order position has
	/// USER_UebernahmeChargeInFertigartikel = -1. Each batch is joined to its batch master row by
	/// article, variant and batch.
	/// </summary>
	public static IEnumerable<ChargeItem> GetMaChargenForUebernahmeInFertigartikel(Mandant man, int faBelId)
	{
		// When the optional user column does not exist, the method returns null rather than an
		// empty list, so callers must check for null.
		if (!man.MainDevice.RealConnection().ColumnExists(man.MainDevice.RealTransaction(), "ELBELORPpsFaBelegePositionen", "USER_UebernahmeChargeInFertigartikel"))
		{
			return null;
		}
		// The record type is written into the SQL text as the literal 2. The order and Mandant are
		// passed as parameters.
		string sqlCommand = "SELECT DISTINCT r.RueckmeldungId, c.Artikel, c.AuspraegungID, c.Charge, c.Verfallsdatum " + $" FROM ELBELORPpsRueckmeldungen r with (readuncommitted) " + $"   INNER JOIN ELBELORPpsRueckmeldungenChargen rc with (readuncommitted) " + $"   ON r.Mandant = rc.Mandant and r.RueckmeldungID = rc.RueckmeldungID" + $" INNER JOIN ELBELORChargen c with (readuncommitted) " + $"   ON r.Mandant = c.Mandant and r.Artikelnummer = c.Artikel and r.AuspraegungID = c.AuspraegungID and rc.Charge = c.Charge " + $" INNER JOIN ELBELORPpsFaBelegePositionen fbp with (readuncommitted) " + $"   ON r.Mandant = fbp.Mandant and r.Artikelnummer = fbp.RessourceNummer and r.AuspraegungID = fbp.AuspraegungID and fbp.BelID = r.BelID " + $" WHERE r.mandant = @manId AND r.BelId = @faBelId AND r.BatchID = 0" + $" AND r.Typ = {(short)2} AND fbp.USER_UebernahmeChargeInFertigartikel = -1" + " ORDER BY r.RueckmeldungId";
		return man.MainDevice.Query<ChargeItem>(sqlCommand, new
		{
			manId = man.Id,
			faBelId = faBelId
		}, buffered: true);
	}

	/// <summary>
	/// Builds the type 6 finished-goods record of a total completion. It returns null unless the
	/// config books goods to stock (Lagerfertig) and automatic posting of finished goods is on.
	/// </summary>
	internal static Rueckmeldung CreateRueckmeldungFertigmeldung(Mandant man, GesamtFm gesamtFm, ArtikelItem artikelItem, ArtikelVariantItem variant)
	{
		if (gesamtFm.Config.MaterialZugangArt != Rueckmeldung.MaterialZugangArten.Lagerfertig)
		{
			return null;
		}
		if (!gesamtFm.Config.AutomatischBuchenFertigmeldung)
		{
			return null;
		}
		Rueckmeldung rueckmeldung = new Rueckmeldung();
		rueckmeldung.Init(man);
		rueckmeldung.RueckmeldungTyp = 6;
		rueckmeldung.BelegHandle = gesamtFm.FaBeleg.BelegHandle;
		rueckmeldung.DatumZeitStart = gesamtFm.Config.DatumGesamtfertigmeldung;
		rueckmeldung.DatumZeitEnde = rueckmeldung.DatumZeitStart;
		rueckmeldung.IstEnde = gesamtFm.Config.MitFertigungsauftragBeenden;
		rueckmeldung.LagerplatzHandle = gesamtFm.FaBeleg.PlatzHandle;
		rueckmeldung.AuspraegungsHandle = variant.AuspraegungID;
		rueckmeldung.Artikelnummer = artikelItem.Artikelnummer;
		rueckmeldung.MandantenJahr = gesamtFm.Config.MandantenJahr;
		rueckmeldung.Mitarbeiternummer = gesamtFm.Mitarbeiternummer;
		// In Material mode and in the default branch, the quantity is this run's IstMenge. In
		// Fertigmeldung mode it is the order's remaining quantity.
		switch (gesamtFm.Config.MaterialZeitBuchungsArt)
		{
		case GesamtRueckmeldung.MaterialZeitBuchungsArten.Material:
			rueckmeldung.Menge = gesamtFm.IstMenge;
			rueckmeldung.MengeGut = rueckmeldung.Menge;
			break;
		case GesamtRueckmeldung.MaterialZeitBuchungsArten.Fertigmeldung:
			// Example: Fertigungsmenge 100 and order IstMenge 60 give Menge 40. An order already
			// at 100 gives 0, and the method returns null.
			rueckmeldung.Menge = gesamtFm.FaBeleg.Fertigungsmenge - gesamtFm.FaBeleg.IstMenge;
			rueckmeldung.MengeGut = rueckmeldung.Menge;
			if (rueckmeldung.Menge <= 0m)
			{
				return null;
			}
			break;
		default:
			rueckmeldung.Menge = gesamtFm.IstMenge;
			rueckmeldung.MengeGut = gesamtFm.IstMenge;
			break;
		}
		rueckmeldung.Menge = rueckmeldung.MengeGut;
		rueckmeldung.MengeGut = rueckmeldung.Menge;
		rueckmeldung.Lagerplaetze = gesamtFm.Lagerplaetze;
		rueckmeldung.SetFaBeleg(gesamtFm.FaBeleg);
		// The first storage position is used when one exists, otherwise an empty one. Both are
		// handed to the split setup.
		LagerPosition lagerPosition = gesamtFm.Lagerplaetze?[0];
		if (lagerPosition == null)
		{
			lagerPosition = new LagerPosition();
		}
		CreateRueckmeldungSplit(man, rueckmeldung, lagerPosition, artikelItem, variant);
		return rueckmeldung;
	}

	/// <summary>
	/// Builds type 1 operation records for one order position. For each operation it creates an
	/// optional setup record and a main record. It returns null when automatic posting of
	/// operations is off.
	/// </summary>
	internal static List<Rueckmeldung> CreateRueckmeldungenArbeitsgang(Mandant man, BelegPosition belegPosition, GesamtFm gesamtFm)
	{
		if (!gesamtFm.Config.AutomatischBuchenArbeitsgang)
		{
			return null;
		}
		List<Rueckmeldung> list = new List<Rueckmeldung>();
		List<ArbeitsgangPosition> arbeitsgaenge = new List<ArbeitsgangPosition>();
		bool lohnKostenArbeitsplatzGet = true;
		short anzahlArbeitsplaetze = 0;
		// Only operations with allocations (Belegungen) are used. If any of them is a worker
		// (Mitarbeiter) resource, labour costs are not taken from the workplace for any record of
		// this position.
		foreach (ArbeitsgangPosition arbeitsgangPositionen in belegPosition.ArbeitsgangPositionen)
		{
			if (arbeitsgangPositionen.Belegungen.Count <= 0)
			{
				continue;
			}
			if (arbeitsgangPositionen.RessourceTypAG == Konstanten.RessourcenListeTypKapazitaetsstellenArten.Mitarbeiter)
			{
				lohnKostenArbeitsplatzGet = false;
			}
			else if (arbeitsgangPositionen.RessourceTypAG == Konstanten.RessourcenListeTypKapazitaetsstellenArten.Arbeitsplatz)
			{
				anzahlArbeitsplaetze++;
			}
			arbeitsgaenge.Add(arbeitsgangPositionen);
		}
		// Fallback when no operation has allocations but the position has exactly one operation.
		// That operation is used and counted as one workplace, so the time calculation below has a
		// divisor.
		if (arbeitsgaenge.Count < 1 && belegPosition.ArbeitsgangPositionen.Count == 1)
		{
			arbeitsgaenge.Add(belegPosition.ArbeitsgangPositionen[0]);
			anzahlArbeitsplaetze = 1;
		}
		decimal verteilteMenge = 0m;
		foreach (ArbeitsgangPosition item in arbeitsgaenge)
		{
			// A setup record is made only for the setup time still open. It starts at midnight of
			// the completion date and lasts the open seconds.
			if (gesamtFm.Config.MitRuestzeitenBuchen)
			{
				Rueckmeldung rueckmeldung = new Rueckmeldung
				{
					LohnKostenArbeitsplatzGet = lohnKostenArbeitsplatzGet,
					GetMandantenPropertiesOnInit = true
				};
				rueckmeldung.Init(man);
				rueckmeldung.MaterialEntnahmeArt = gesamtFm.Config.MaterialEntnahmeArt;
				rueckmeldung.MaterialZugangArt = gesamtFm.Config.MaterialZugangArt;
				rueckmeldung.RueckmeldungTyp = 1;
				rueckmeldung.MandantenJahr = DateFunctions.ManJahr;
				rueckmeldung.BelegHandle = belegPosition.BelegHandle;
				rueckmeldung.BelegPositionsHandle = belegPosition.BelegPositionsHandle;
				if (item.RessourceTypAG == Konstanten.RessourcenListeTypKapazitaetsstellenArten.Arbeitsplatz)
				{
					rueckmeldung.Arbeitsplatznummer = item.RessourceNummerAG;
					rueckmeldung.Mitarbeiternummer = gesamtFm.MitarbeiternummerArbeitsgang;
				}
				else if (item.RessourceTypAG == Konstanten.RessourcenListeTypKapazitaetsstellenArten.Mitarbeiter)
				{
					rueckmeldung.Mitarbeiternummer = item.RessourceNummerAG;
				}
				rueckmeldung.DatumZeitStart = gesamtFm.Config.DatumGesamtfertigmeldung.Date;
				// Open setup seconds are the position's planned setup time minus setup time
				// already booked for this resource. Example: 3600 planned and 1200 booked give
				// 2400, so the record runs from 00:00 to 00:40.
				double num = ConversionHelper.ToDouble(ZeitKonvertierung.TextToTimeSeconds(belegPosition.SollRuestzeitText, man)) - ConversionHelper.ToDouble(GetIstZeitforKapazitaetsstelle(man, item, ruesten: true, gesamtFm.RueckmeldungIdsIgnore.ToArray()));
				if (num > 0.0)
				{
					rueckmeldung.DatumZeitEnde = rueckmeldung.DatumZeitStart.AddSeconds(num);
					rueckmeldung.IstRuesten = true;
					rueckmeldung.IstEnde = true;
					rueckmeldung.Menge = 0m;
					rueckmeldung.MengeGut = 0m;
					rueckmeldung.MitPausenabzug = false;
					SetVerursacherBelegPosition(rueckmeldung, belegPosition);
					list.Add(rueckmeldung);
				}
			}
			Rueckmeldung rueckmeldung2 = new Rueckmeldung
			{
				LohnKostenArbeitsplatzGet = lohnKostenArbeitsplatzGet,
				GetMandantenPropertiesOnInit = true
			};
			rueckmeldung2.Init(man);
			rueckmeldung2.MaterialEntnahmeArt = gesamtFm.Config.MaterialEntnahmeArt;
			rueckmeldung2.MaterialZugangArt = gesamtFm.Config.MaterialZugangArt;
			rueckmeldung2.RueckmeldungTyp = 1;
			rueckmeldung2.BelegHandle = gesamtFm.FaBeleg.BelegHandle;
			rueckmeldung2.BelegPositionsHandle = belegPosition.BelegPositionsHandle;
			rueckmeldung2.MandantenJahr = gesamtFm.Config.MandantenJahr;
			rueckmeldung2.IstRuesten = false;
			rueckmeldung2.IstEnde = gesamtFm.Config.MitFertigungsauftragBeenden;
			rueckmeldung2.DatumZeitStart = gesamtFm.Config.DatumGesamtfertigmeldung;
			if (item.RessourceTypAG == Konstanten.RessourcenListeTypKapazitaetsstellenArten.Arbeitsplatz)
			{
				rueckmeldung2.Arbeitsplatznummer = item.RessourceNummerAG;
			}
			else if (item.RessourceTypAG == Konstanten.RessourcenListeTypKapazitaetsstellenArten.Mitarbeiter)
			{
				rueckmeldung2.Mitarbeiternummer = item.RessourceNummerAG;
			}
			// Only the first main record whose computed quantity is non-zero carries the quantity.
			// Later ones get 0, so the quantity is not booked twice across several operations.
			if (verteilteMenge == 0m)
			{
				if (gesamtFm.Config.MaterialZeitBuchungsArt == GesamtRueckmeldung.MaterialZeitBuchungsArten.Material)
				{
					decimal? gemeldeteMenge = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 1, RmErfassungsTyp.Auto, gesamtFm.RueckmeldungIdsIgnore.ToArray());
					// In Material mode, existing automatically captured type 1 quantity on this
					// position ends the method with null instead of a list.
					if (gemeldeteMenge > 0m)
					{
						return null;
					}
					rueckmeldung2.Menge = gesamtFm.IstMenge;
					rueckmeldung2.MengeGut = gesamtFm.IstMenge;
				}
				else if (gesamtFm.Config.MaterialZeitBuchungsArt == GesamtRueckmeldung.MaterialZeitBuchungsArten.Fertigmeldung)
				{
					decimal? gemeldeteMenge2 = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 1, gesamtFm.RueckmeldungIdsIgnore.ToArray());
					// In Fertigmeldung mode, the quantity is what remains of the position's
					// Fertigungsmenge after reported type 1 quantity, floored at 0. Example: 100
					// minus 70 gives 30.
					rueckmeldung2.Menge = belegPosition.Fertigungsmenge - gemeldeteMenge2.GetValueOrDefault();
					if (rueckmeldung2.Menge < 0m)
					{
						rueckmeldung2.Menge = 0m;
					}
					rueckmeldung2.MengeGut = rueckmeldung2.Menge;
				}
				else
				{
					rueckmeldung2.Menge = gesamtFm.IstMenge;
					rueckmeldung2.MengeGut = gesamtFm.IstMenge;
				}
				verteilteMenge = rueckmeldung2.Menge;
			}
			else
			{
				rueckmeldung2.Menge = 0m;
				rueckmeldung2.MengeGut = 0m;
			}
			// When no workplace operation was counted, for example with only worker operations,
			// the main record gets zero duration.
			if (anzahlArbeitsplaetze == 0)
			{
				rueckmeldung2.DatumZeitEnde = rueckmeldung2.DatumZeitStart;
			}
			else
			{
				// A non-positive performance level (Leistungsgrad) is treated as 100 %. This also
				// keeps IstZeitCalculate from dividing by zero.
				decimal num2 = ((item.Leistungsgrad > 0m) ? item.Leistungsgrad : 100m);
				// The distributed quantity is shared evenly among workplaces for the time.
				// Example: 50 pieces on two workplace operations give each record the time for 25
				// pieces, while only the first record carries the 50.
				rueckmeldung2.DatumZeitEnde = rueckmeldung2.DatumZeitStart.AddSeconds((double)IstZeitCalculate(man, belegPosition, verteilteMenge / (decimal)anzahlArbeitsplaetze, num2));
			}
			rueckmeldung2.Lagerplaetze = gesamtFm.Lagerplaetze;
			// A record with no good quantity that does not end the order is flagged so that it
			// does not end the feedback (FertigmeldungDoNotEnd).
			if (rueckmeldung2.MengeGut == 0m && !rueckmeldung2.IstEnde)
			{
				rueckmeldung2.FertigmeldungDoNotEnd = true;
			}
			if (string.IsNullOrEmpty(rueckmeldung2.Mitarbeiternummer))
			{
				rueckmeldung2.Mitarbeiternummer = gesamtFm.MitarbeiternummerArbeitsgang;
			}
			rueckmeldung2.MitPausenabzug = false;
			// Records without quantity and without duration are skipped. A zero-quantity record
			// with time is still kept.
			if (rueckmeldung2.Menge == 0m && Math.Abs((rueckmeldung2.DatumZeitEnde - rueckmeldung2.DatumZeitStart).TotalSeconds) <= 0.0)
			{
				continue;
			}
			SetVerursacherBelegPosition(rueckmeldung2, belegPosition);
			list.Add(rueckmeldung2);
		}
		return list;
	}

	/// <summary>
	/// Builds the type 2 material record for one position. The quantity comes from the position's
	/// quantity per unit, either from the run's or the order's completed quantity, or from what is
	/// still open.
	/// </summary>
	internal static Rueckmeldung CreateRueckmeldungMaterial(Mandant man, BelegPosition belegPosition, GesamtFm gesamtFm)
	{
		// An empty Fertigungsart lets the record through. A set one must be "EF", and positions
		// with Materialteileart "IT" are skipped.
		if (!string.IsNullOrEmpty(gesamtFm.FaBeleg.Fertigungsart) && (gesamtFm.FaBeleg.Fertigungsart != "EF" || belegPosition.Materialteileart == "IT"))
		{
			return null;
		}
		if (!gesamtFm.Config.AutomatischBuchenMaterial)
		{
			return null;
		}
		Rueckmeldung rueckmeldung = new Rueckmeldung();
		rueckmeldung.Init(man);
		rueckmeldung.RueckmeldungTyp = 2;
		rueckmeldung.BelegHandle = gesamtFm.FaBeleg.BelegHandle;
		rueckmeldung.BelegPositionsHandle = belegPosition.BelegPositionsHandle;
		rueckmeldung.Artikelnummer = belegPosition.RessourceNummer;
		rueckmeldung.AuspraegungsHandle = belegPosition.AuspraegungsHandle;
		rueckmeldung.DatumZeitStart = gesamtFm.Config.DatumGesamtfertigmeldung;
		rueckmeldung.DatumZeitEnde = gesamtFm.Config.DatumGesamtfertigmeldung;
		rueckmeldung.LagerplatzHandle = belegPosition.PlatzHandle;
		rueckmeldung.Mitarbeiternummer = gesamtFm.Mitarbeiternummer;
		rueckmeldung.MandantenJahr = gesamtFm.Config.MandantenJahr;
		if (gesamtFm.Config.MitFertigungsauftragBeenden)
		{
			decimal? gemeldeteMenge = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 2, gesamtFm.RueckmeldungIdsIgnore.ToArray());
			decimal? gemeldeteMengeGeruestet = GetGemeldeteMengeGeruestet(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 2, gesamtFm.RueckmeldungIdsIgnore.ToArray());
			decimal? gemeldeteMengeZusatzverbrauch = GetGemeldeteMengeZusatzverbrauch(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 2, gesamtFm.RueckmeldungIdsIgnore.ToArray());
			// Net quantity already reported is the plain reported sum minus the setup and
			// extra-consumption parts. A positive net means material was already booked, so no
			// automatic record is made.
			if (gemeldeteMenge.GetValueOrDefault() - (gemeldeteMengeGeruestet.GetValueOrDefault() + gemeldeteMengeZusatzverbrauch.GetValueOrDefault()) > 0m)
			{
				return null;
			}
			// When ending the order, the quantity is per-unit consumption times the order's
			// IstMenge. Example: Menge 4 and Umrechnungsfaktor 1 with IstMenge 25 give 100.
			rueckmeldung.Menge = belegPosition.Menge / belegPosition.Umrechnungsfaktor * gesamtFm.FaBeleg.IstMenge;
		}
		else
		{
			if (gesamtFm.Config.MaterialZeitBuchungsArt == GesamtRueckmeldung.MaterialZeitBuchungsArten.Material)
			{
				decimal? gemeldeteMenge2 = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 2, RmErfassungsTyp.Auto, gesamtFm.RueckmeldungIdsIgnore.ToArray());
				decimal? gemeldeteMengeGeruestet2 = GetGemeldeteMengeGeruestet(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 2, gesamtFm.RueckmeldungIdsIgnore.ToArray());
				decimal? gemeldeteMengeZusatzverbrauch2 = GetGemeldeteMengeZusatzverbrauch(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 2, gesamtFm.RueckmeldungIdsIgnore.ToArray());
				if (gemeldeteMenge2.GetValueOrDefault() - (gemeldeteMengeGeruestet2.GetValueOrDefault() + gemeldeteMengeZusatzverbrauch2.GetValueOrDefault()) > 0m)
				{
					return null;
				}
				rueckmeldung.Menge = belegPosition.Menge / belegPosition.Umrechnungsfaktor * gesamtFm.IstMenge;
			}
			else if (gesamtFm.Config.MaterialZeitBuchungsArt == GesamtRueckmeldung.MaterialZeitBuchungsArten.Fertigmeldung)
			{
				decimal? gemeldeteMenge3 = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 2, gesamtFm.RueckmeldungIdsIgnore.ToArray());
				decimal? gemeldeteMengeGeruestet3 = GetGemeldeteMengeGeruestet(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 2, gesamtFm.RueckmeldungIdsIgnore.ToArray());
				decimal? gemeldeteMengeZusatzverbrauch3 = GetGemeldeteMengeZusatzverbrauch(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 2, gesamtFm.RueckmeldungIdsIgnore.ToArray());
				decimal num = gemeldeteMenge3.GetValueOrDefault() - (gemeldeteMengeGeruestet3.GetValueOrDefault() + gemeldeteMengeZusatzverbrauch3.GetValueOrDefault());
				// In Fertigmeldung mode, the quantity is derived by BasicFunctions.Sollmenge from
				// the net already reported, the total completed quantity (this run plus the order)
				// and the conversion factor, honouring one-time quantities. A negative result is
				// floored at 0.
				rueckmeldung.Menge = BasicFunctions.Sollmenge(num, gesamtFm.IstMenge + gesamtFm.FaBeleg.IstMenge, belegPosition.Umrechnungsfaktor, BasicFunctions.CBool2(belegPosition.IstEinmalmenge));
				if (rueckmeldung.Menge < 0m)
				{
					rueckmeldung.Menge = 0m;
				}
			}
			else
			{
				rueckmeldung.Menge = belegPosition.Menge / belegPosition.Umrechnungsfaktor * gesamtFm.IstMenge;
			}
		}
		// For a one-time quantity (Einmalmenge), the full position quantity is booked only while
		// nothing has been used. Otherwise it becomes 0, and the record is then dropped below.
		if (BasicFunctions.CBool2(belegPosition.IstEinmalmenge))
		{
			rueckmeldung.Menge = ((belegPosition.IstMenge <= 0m) ? belegPosition.Menge : 0m);
		}
		// The quantity is rounded to the position's decimals before the zero check, so a tiny
		// remainder that rounds to 0 also yields null.
		rueckmeldung.Menge = BasicFunctions.RoundFix(rueckmeldung.Menge, belegPosition.MengeNks);
		if (rueckmeldung.Menge <= 0m)
		{
			return null;
		}
		rueckmeldung.IstEnde = gesamtFm.Config.MitFertigungsauftragBeenden;
		SetVerursacherBelegPosition(rueckmeldung, belegPosition);
		// The position object is passed along, so the loss is taken from it without a database
		// query. The loss is then added on top of Menge.
		CalculateSchwundMenge(man, rueckmeldung, belegPosition);
		return rueckmeldung;
	}

	/// <summary>
	/// Builds the type 7 offcut (Verschnitt) record for one position of an "EF" order when
	/// automatic material posting is on.
	/// </summary>
	internal static Rueckmeldung CreateRueckmeldungVerschnitt(Mandant man, BelegPosition belegPosition, GesamtFm gesamtFm)
	{
		if (gesamtFm.FaBeleg.Fertigungsart != "EF")
		{
			return null;
		}
		if (!gesamtFm.Config.AutomatischBuchenMaterial)
		{
			return null;
		}
		Rueckmeldung rueckmeldung = new Rueckmeldung();
		rueckmeldung.Init(man);
		rueckmeldung.RueckmeldungTyp = 7;
		rueckmeldung.BelegHandle = gesamtFm.FaBeleg.BelegHandle;
		rueckmeldung.BelegPositionsHandle = belegPosition.BelegPositionsHandle;
		rueckmeldung.Artikelnummer = belegPosition.RessourceNummer;
		rueckmeldung.AuspraegungsHandle = belegPosition.AuspraegungsHandle;
		rueckmeldung.DatumZeitStart = gesamtFm.Config.DatumGesamtfertigmeldung;
		rueckmeldung.DatumZeitEnde = gesamtFm.Config.DatumGesamtfertigmeldung;
		rueckmeldung.LagerplatzHandle = belegPosition.PlatzHandle;
		rueckmeldung.Mitarbeiternummer = gesamtFm.Mitarbeiternummer;
		rueckmeldung.MandantenJahr = gesamtFm.Config.MandantenJahr;
		// The Fertigungsmenge > 0 guard also protects the division in the last branch. With no
		// positive Fertigungsmenge, no quantity is computed here and Menge keeps the value Init
		// left.
		if (gesamtFm.FaBeleg.Fertigungsmenge > 0m)
		{
			if (gesamtFm.Config.MitFertigungsauftragBeenden)
			{
				decimal? gemeldeteMenge = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 7, gesamtFm.RueckmeldungIdsIgnore.ToArray());
				if (gemeldeteMenge.GetValueOrDefault() > 0m)
				{
					return null;
				}
				// Offcut already booked as type 6 lines without a position, for this article and
				// variant, blocks a second automatic record just as type 7 records on the position
				// do.
				decimal? gemeldeteMengeFmVerschnitt = GetGemeldeteMengeFmVerschnitt(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.RessourceNummer, belegPosition.AuspraegungsHandle, gesamtFm.RueckmeldungIdsIgnore.ToArray());
				if (gemeldeteMengeFmVerschnitt.GetValueOrDefault() > 0m)
				{
					return null;
				}
				rueckmeldung.Menge = belegPosition.Menge / belegPosition.Umrechnungsfaktor * gesamtFm.FaBeleg.IstMenge;
			}
			else
			{
				if (gesamtFm.Config.MaterialZeitBuchungsArt == GesamtRueckmeldung.MaterialZeitBuchungsArten.Material)
				{
					decimal? gemeldeteMenge2 = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 7, RmErfassungsTyp.Auto, gesamtFm.RueckmeldungIdsIgnore.ToArray());
					if (gemeldeteMenge2.GetValueOrDefault() > 0m)
					{
						return null;
					}
					decimal? gemeldeteMengeFmVerschnitt2 = GetGemeldeteMengeFmVerschnitt(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.RessourceNummer, belegPosition.AuspraegungsHandle, gesamtFm.RueckmeldungIdsIgnore.ToArray());
					if (gemeldeteMengeFmVerschnitt2.GetValueOrDefault() > 0m)
					{
						return null;
					}
					rueckmeldung.Menge = belegPosition.Menge / belegPosition.Umrechnungsfaktor * (gesamtFm.IstMenge + gesamtFm.FaBeleg.IstMenge);
				}
				else if (gesamtFm.Config.MaterialZeitBuchungsArt == GesamtRueckmeldung.MaterialZeitBuchungsArten.Fertigmeldung)
				{
					decimal? gemeldeteMenge3 = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 7, gesamtFm.RueckmeldungIdsIgnore.ToArray());
					// The quantity still open is derived from the reported type 7 quantity and the
					// total completed quantity, and is floored at 0.
					rueckmeldung.Menge = BasicFunctions.Sollmenge(gemeldeteMenge3.GetValueOrDefault(), gesamtFm.IstMenge + gesamtFm.FaBeleg.IstMenge, belegPosition.Umrechnungsfaktor);
					if (decimal.Compare(rueckmeldung.Menge, 0m) < 0)
					{
						rueckmeldung.Menge = 0m;
					}
				}
				else
				{
					// Proportional share of the planned quantity. Example: Sollmenge 20,
					// Fertigungsmenge 100 and IstMenge 30 give 20 / 100 × 30 = 6.
					rueckmeldung.Menge = belegPosition.Sollmenge / gesamtFm.FaBeleg.Fertigungsmenge * gesamtFm.IstMenge;
				}
			}
		}
		if (rueckmeldung.Menge == 0m)
		{
			return null;
		}
		rueckmeldung.MengeGut = rueckmeldung.Menge;
		rueckmeldung.IstEnde = gesamtFm.Config.MitFertigungsauftragBeenden;
		SetVerursacherBelegPosition(rueckmeldung, belegPosition);
		return rueckmeldung;
	}

	/// <summary>
	/// Builds the type 4 subcontracting record for one position of an "EF" order. It carries the
	/// subcontractor account, the position's price and a duration derived from the piece time.
	/// </summary>
	internal static Rueckmeldung CreateRueckmeldungFremdfertigung(Mandant man, BelegPosition belegPosition, GesamtFm gesamtFm)
	{
		if (!gesamtFm.Config.AutomatischBuchenFremdfertigung)
		{
			return null;
		}
		if (gesamtFm.FaBeleg.Fertigungsart != "EF")
		{
			return null;
		}
		// A non-positive performance level is treated as 100 % before the duration is computed.
		decimal leistungsgrad = ((belegPosition.Leistungsgrad > 0m) ? belegPosition.Leistungsgrad : 100m);
		Rueckmeldung rueckmeldung = new Rueckmeldung
		{
			GetMandantenPropertiesOnInit = true
		};
		rueckmeldung.Init(man);
		rueckmeldung.MaterialEntnahmeArt = gesamtFm.Config.MaterialEntnahmeArt;
		rueckmeldung.MaterialZugangArt = gesamtFm.Config.MaterialZugangArt;
		rueckmeldung.MandantenJahr = gesamtFm.Config.MandantenJahr;
		rueckmeldung.RueckmeldungTyp = 4;
		rueckmeldung.BelegHandle = gesamtFm.FaBeleg.BelegHandle;
		rueckmeldung.BelegPositionsHandle = belegPosition.BelegPositionsHandle;
		rueckmeldung.LieferantKonto = belegPosition.FremdfertigerKonto;
		rueckmeldung.Artikelnummer = belegPosition.RessourceNummer;
		rueckmeldung.IstRuesten = false;
		rueckmeldung.Mitarbeiternummer = gesamtFm.Mitarbeiternummer;
		// Subcontracting ends its position unless it is the last AP, FF or AG position of the
		// order. For that position it ends only when the whole order is being ended.
		rueckmeldung.IstEnde = rueckmeldung.BelegPositionsHandle != BelegPositionIdLastGet(gesamtFm.FaBeleg) || gesamtFm.Config.MitFertigungsauftragBeenden;
		rueckmeldung.DatumZeitStart = gesamtFm.Config.DatumGesamtfertigmeldung.Date;
		// The record starts at midnight of the completion date and lasts the computed actual time
		// for this run's IstMenge.
		rueckmeldung.DatumZeitEnde = rueckmeldung.DatumZeitStart.AddSeconds(Convert.ToDouble(IstZeitCalculate(man, belegPosition, gesamtFm.IstMenge, leistungsgrad)));
		if (gesamtFm.Config.MaterialZeitBuchungsArt == GesamtRueckmeldung.MaterialZeitBuchungsArten.Material)
		{
			// In Material mode, automatically captured type 4 quantity already on this position
			// means nothing more is booked.
			decimal? gemeldeteMenge = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 4, RmErfassungsTyp.Auto, gesamtFm.RueckmeldungIdsIgnore.ToArray());
			if (gemeldeteMenge.GetValueOrDefault() > 0m)
			{
				return null;
			}
			rueckmeldung.Menge = belegPosition.Menge / belegPosition.Umrechnungsfaktor * (gesamtFm.IstMenge + gesamtFm.FaBeleg.IstMenge);
			rueckmeldung.MengeGut = rueckmeldung.Menge;
		}
		else if (gesamtFm.Config.MaterialZeitBuchungsArt == GesamtRueckmeldung.MaterialZeitBuchungsArten.Fertigmeldung)
		{
			decimal? gemeldeteMenge2 = GetGemeldeteMenge(man, gesamtFm.FaBeleg.BelegHandle, belegPosition.BelegPositionsHandle, 4, gesamtFm.RueckmeldungIdsIgnore.ToArray());
			rueckmeldung.Menge = BasicFunctions.Sollmenge(gemeldeteMenge2.GetValueOrDefault(), gesamtFm.IstMenge + gesamtFm.FaBeleg.IstMenge, belegPosition.Umrechnungsfaktor);
			rueckmeldung.MengeGut = rueckmeldung.Menge;
		}
		else
		{
			rueckmeldung.Menge = gesamtFm.IstMenge;
			rueckmeldung.MengeGut = gesamtFm.IstMenge;
		}
		rueckmeldung.EinzelpreisIst = belegPosition.Preis;
		// Non-positive Menge or MengeGut yields null, so only positive subcontracting records are
		// returned.
		if (rueckmeldung.Menge <= 0m)
		{
			return null;
		}
		if (rueckmeldung.MengeGut <= 0m)
		{
			return null;
		}
		SetVerursacherBelegPosition(rueckmeldung, belegPosition);
		return rueckmeldung;
	}

	/// <summary>
	/// Sums the actual seconds already booked on an order position for one resource, separately for
	/// setup or non-setup. Records from the ignore list are left out.
	/// </summary>
	private static decimal GetIstZeitforKapazitaetsstelle(Mandant man, ArbeitsgangPosition arbeitsgangPosition, bool ruesten, int[] rueckmeldungIdsIgnore)
	{
		string text = "SELECT DatumZeitStart, DatumZeitEnde, IstPausenabzug, Mitarbeiternummer, Arbeitsplatznummer FROM ELBELORPpsRueckmeldungen WITH(Readuncommitted) WHERE Mandant = @mandantId AND BelPosID = @belegPositionId AND IstRuesten = @istRuesten";
		// A workplace resource is matched on Arbeitsplatznummer. Every other resource type is
		// matched on Mitarbeiternummer.
		text = ((arbeitsgangPosition.RessourceTypAG != Konstanten.RessourcenListeTypKapazitaetsstellenArten.Arbeitsplatz) ? (text + " AND Mitarbeiternummer = @ressourcenummerAg") : (text + " AND Arbeitsplatznummer = @ressourcenummerAg"));
		if (rueckmeldungIdsIgnore?.Length > 0)
		{
			// The ignore ids are joined as integers straight into the SQL text instead of being
			// passed as a parameter.
			text = text + " AND RueckmeldungId NOT IN (" + string.Join(",", rueckmeldungIdsIgnore.ToArray()) + ")";
		}
		IGenericCommand genericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(text);
		genericCommand.AppendInParameter("mandantId", typeof(int), man.Id);
		genericCommand.AppendInParameter("belegPositionId", typeof(int), arbeitsgangPosition.BelegPositionsHandle);
		genericCommand.AppendInParameter("istRuesten", typeof(short), ConversionHelper.ToDBBoolean(ruesten));
		genericCommand.AppendInParameter("ressourcenummerAg", typeof(string), arbeitsgangPosition.RessourceNummerAG);
		decimal num = 0m;
		using (IGenericReader genericReader = genericCommand.ExecuteReader())
		{
			while (genericReader.Read())
			{
				// Rows missing either a start or an end time add nothing.
				if (genericReader.GetNullableDateTime("DatumZeitStart").HasValue && genericReader.GetNullableDateTime("DatumZeitEnde").HasValue)
				{
					decimal dauer = new decimal(genericReader.GetDateTime("DatumZeitEnde").Subtract(genericReader.GetDateTime("DatumZeitStart")).TotalSeconds);
					if (decimal.Compare(dauer, 0m) > 0 && genericReader.GetDBBoolean("IstPausenAbzug"))
					{
						// When pause deduction is set and the duration is positive, the pause
						// minutes returned by PauseGet are converted to seconds and subtracted.
						// Example: 08:00 to 10:00 is 7200 s, and a 15-minute pause leaves 6300 s.
						dauer -= Renlarex.OfficeLine.Pps.RueckmeldungEngine.Tools.PauseGet(man, genericReader.GetString("Mitarbeiternummer"), genericReader.GetString("Arbeitsplatznummer"), genericReader.GetDateTime("DatumZeitStart"), genericReader.GetDateTime("datumzeitende"), 2) * 60m;
					}
					// A pause longer than the interval is floored at 0, so a single row never
					// reduces the total.
					if (decimal.Compare(dauer, 0m) < 0)
					{
						dauer = 0m;
					}
					num += dauer;
				}
			}
		}
		return num;
	}

	/// <summary>
	/// Actual seconds equal piece time in seconds divided by the converted conversion factor, times
	/// the quantity scaled by the performance level, rounded to 4 places. Example: 60 s, factor 1,
	/// 10 pieces at 80 % give 60 × 10 / 0.8 = 750. A performance level of 0 would divide by zero.
	/// </summary>
	private static decimal IstZeitCalculate(Mandant man, BelegPosition belegPosition, decimal istMenge, decimal leistungsgrad)
	{
		return Mathematic.Round(new decimal(ZeitKonvertierung.TextToTimeSeconds(belegPosition.StueckzeitText, man)) / BasicFunctions.UmrechnungsfaktorKonvertieren(belegPosition.Umrechnungsfaktor) * (istMenge / (0.01m * leistungsgrad)), 4);
	}

	/// <summary>
	/// Returns the last AP, FF or AG position in Position order. If none exists, it returns the
	/// highest position. It returns 0 when the order has no positions.
	/// </summary>
	private static int BelegPositionIdLastGet(Beleg faBeleg)
	{
		if (faBeleg.Positionen.Count == 0)
		{
			return 0;
		}
		// All three types are checked in one descending pass, so the highest-ordered position of
		// any of them wins, whichever of the three types it is.
		foreach (BelegPosition item in faBeleg.Positionen.OrderByDescending((BelegPosition p) => p.Position))
		{
			if (item.RessourceTyp == "AP")
			{
				return item.BelegPositionsHandle;
			}
			if (item.RessourceTyp == "FF")
			{
				return item.BelegPositionsHandle;
			}
			if (item.RessourceTyp == "AG")
			{
				return item.BelegPositionsHandle;
			}
		}
		return faBeleg.Positionen.OrderByDescending((BelegPosition p) => p.Position).First().BelegPositionsHandle;
	}

	/// <summary>
	/// Stores the position object itself, not its handles, so that the handles can be read at save
	/// time, after the order and its positions have been saved.
	/// </summary>
	private static void SetVerursacherBelegPosition(Rueckmeldung rm, BelegPosition belPos)
	{
		rm.GarritixProperties.ObjectValues[GarritixPropertyFaBelegPositionName] = belPos;
	}

	/// <summary>
	/// Fills the order and position handles just before saving. The attached order object is used
	/// first. Types 2 and 7 then look up the position by article and variant. The stored causing
	/// position is used only when both handles are still unset.
	/// </summary>
	private static void UpdateVerursacherIds(Mandant man, Rueckmeldung rm)
	{
		UpdateBelegHandle(rm);
		if (rm.RueckmeldungTyp == 2 || rm.RueckmeldungTyp == 7)
		{
			if (rm.BelegPositionsHandle == 0)
			{
				rm.BelegPositionsHandle = PpsDataFunctions.GetBelegPositionsHandle(man, rm.BelegHandle, rm.Artikelnummer, rm.AuspraegungsHandle, rm.RueckmeldungTyp) ?? 0;
			}
		}
		if (rm.BelegHandle <= 0 && rm.BelegPositionsHandle <= 0 && rm.GarritixProperties.ExistParameter(GarritixPropertyFaBelegPositionName) && rm.GarritixProperties.ObjectValues[GarritixPropertyFaBelegPositionName] is BelegPosition belegPosition)
		{
			// A stored position without its own handles means the order was not saved yet, and
			// saving the record is refused.
			if (belegPosition.BelegPositionsHandle == 0 || belegPosition.BelegHandle == 0)
			{
				throw new OfficeLineException("Save FertigungsAuftrag First!");
			}
			rm.BelegHandle = belegPosition.BelegHandle;
			rm.BelegPositionsHandle = belegPosition.BelegPositionsHandle;
		}
	}

	/// <summary>
	/// Applies only when an order object is attached. A record built with only a handle keeps that
	/// handle.
	/// </summary>
	private static void UpdateBelegHandle(Rueckmeldung rm)
	{
		if (rm.GetFaBeleg() is Beleg beleg)
		{
			if (beleg.BelegHandle == 0)
			{
				throw new OfficeLineException("Save FertigungsAuftrag First!");
			}
			rm.BelegHandle = beleg.BelegHandle;
		}
	}

	/// <summary>
	/// Row shape for the batch query. Its properties are filled from the RueckmeldungID and BatchID
	/// result columns.
	/// </summary>
	private class RueckmeldungKey
	{
		public int RueckmeldungID { get; set; }

		public int BatchID { get; set; }
	}
}
