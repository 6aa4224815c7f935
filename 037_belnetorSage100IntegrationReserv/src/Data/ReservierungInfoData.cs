/*
 * Works out reservation figures for one article and variant from the abaReservierungen table and
 * from stock positions, and returns them as ReservierungInfo rows for display. GetReservierungInfo
 * builds one row per input charge when charges count, or else one total row, and fills in stock,
 * reserved and used amounts, storage places, shipping units, charge status and the documents
 * behind each reservation. It then adds cross reservations held on exclusive storage locations
 * and, in the charge case, assigns expiry colours. GetReservierungInfoVEs splits rows by shipping
 * unit, and SynchWithExistingReservierung moves row figures by reservation lists held in memory.
 * Every query reads with readuncommitted through man.MainDevice and filters by man.Id.
 */
using belnetor.Sage100.Integration.Data;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Sage100.Integration.Reservierung.Helper;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;

namespace belnetor.Sage100.Integration.Reservierung.Data
{
    /// <summary>
    /// Only static helpers with no state of their own, so calls can be made in any order. Each
    /// method takes the Mandant it queries and reads settings from.
    /// </summary>
    public class ReservierungInfoData
    {

        /// <summary>
        /// Works out how much of the reservations of other disposition types is not yet covered by
        /// stock on exclusive storage locations. It returns one entry per lowercase charge, and
        /// only when the article is charge-managed with stock. A type of 0 looks at AktEinkAuftrag
        /// and Verkaufskommissionierung, and any other type value looks at AktiverAuftrag.
        /// </summary>
        private static List<ReservierungInfo> GetCrossReservierungen(Mandant man, ArtikelItem artItem, int auspraegungId, string[] inputChargen, short type)
        {
            // This flag is the negation of a boolean mandant property. The same flag goes to both
            // the location lookup and the stock queries, so both count stock the same way.
            bool zeichenbestand = !ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250209320));
            List<DispositionsTyp> types = new List<DispositionsTyp>();
            if (type != 0)
                types.Add(DispositionsTyp.AktiverAuftrag);
            else
                types.AddRange(new List<DispositionsTyp>() {
                            DispositionsTyp.AktEinkAuftrag,
                            DispositionsTyp.Verkaufskommissionierung });
            // These exclusive storage locations belong to the chosen disposition types, and only
            // stock on them is subtracted below.
            var lagerOrtExcl = ReservierungData.GetExclusiveLagerOrte(man, types, zeichenbestand);

            MengePositionItemCollection allMenges = new MengePositionItemCollection();

            // With no exclusive locations allMenges stays empty, so the reserved minus used figure
            // is kept without any stock taken off.
            if (lagerOrtExcl.Any())
            {
                // A mandant setting chooses whether stock is counted by quantity or by shipping
                // units.
                var genBestand = (ReservierungDatenherkunftBestand) ConversionHelper.ToInt16(man.PropertyManager.GetValue(250209339)); 
                allMenges = genBestand == ReservierungDatenherkunftBestand.Menge 
                    ? LagerbestandData.GetLagerBestand(man, artItem, auspraegungId, null, lagerOrtExcl, zeichenbestand)
                    : LagerbestandData.GetVersandeinheitenBestand(man, artItem, auspraegungId, null, lagerOrtExcl, zeichenbestand);
            }
            // Keys are lowercase charges, so charges that differ only in case fall on the same
            // entry.
            var ret = new Dictionary<string, ReservierungInfo>();
            var mitFremdreservierungAberSetzeunbekannt = new List<short>();
            // The disposition types become the short array used for the Type IN filter of the
            // reservation queries.
            types.ForEach(t => mitFremdreservierungAberSetzeunbekannt.Add((short)t));
            if (artItem.Chargenpflicht == (short)belnetor.Shared.FromSage.ArtikelChargenPflicht.MitBestand)
            {
                var chargenReserved = GetChargenMengeReservierung(man, artItem.Artikelnummer, auspraegungId, null, (short)ReservierungWirkung.Bestandserhöhung, inputChargen, mitFremdreservierungAberSetzeunbekannt.ToArray());
                var chargenUsed = GetChargenMengeReservierung(man, artItem.Artikelnummer, auspraegungId, null, (short)ReservierungWirkung.Bestandsreduzierung, inputChargen, mitFremdreservierungAberSetzeunbekannt.ToArray());
                if (artItem.Chargenpflicht == (short)belnetor.Shared.FromSage.ArtikelChargenPflicht.MitBestand)
                {
                    // Example: reserved 10, used 3 and 4 on exclusive locations for the same
                    // charge leave 10 − 3 − 4 = 3, which is kept. A result of 0 or below is
                    // dropped.
                    foreach (var c in chargenReserved)
                    {
                        // Used amounts are matched to the charge ignoring case, and only the first
                        // match counts.
                        var used = chargenUsed.Find(c1 => c1.Charge.ToLower() == c.Charge.ToLower());
                        if (used != null) c.Menge -= used.Menge;
                        // Stock of this charge on every exclusive location position is subtracted,
                        // and the charge comparison ignores case.
                        foreach (var used1 in allMenges.SelectMany(b => b.Chargen).Where(c1 => c1.Charge.ToLower() == c.Charge.ToLower()))
                        {
                            c.Menge -= used1.Menge;
                        }
                        if (c.Menge > 0) ret.Add(c.Charge.ToLower(), new ReservierungInfo() { Charge = c.Charge, Reserved = c.Menge });
                    }
                }
                else
                {
                    var reserved = GetMengeReservierung(man, artItem, auspraegungId, null, null, (short)ReservierungWirkung.Bestandserhöhung, mitFremdreservierungAberSetzeunbekannt.ToArray());
                    var used = GetMengeReservierung(man, artItem, auspraegungId, null, null, (short)ReservierungWirkung.Bestandsreduzierung, mitFremdreservierungAberSetzeunbekannt.ToArray());
                    var resInfoReserved = (reserved - used);
                    resInfoReserved -= allMenges.Sum(b => b.MengeBasis);
                    if (resInfoReserved > 0) ret.Add("", new ReservierungInfo() { Reserved = resInfoReserved });
                }
            }
            // Each returned entry has a positive Reserved amount.
            return ret.Values.ToList<ReservierungInfo>();
        }

        /// <summary>
        /// Adds cross reservations to the Reserved amount of every row and recalculates it. This
        /// happens only when type is given and has either exactly one element or no AktiverAuftrag
        /// among several. type[0] alone picks the other disposition types: for example, {0} looks
        /// at purchase orders and commissioning.
        /// </summary>
        private static void AddCrossReservierung(Mandant man, ArtikelItem artikel, int auspraegungId, string[] inputChargen, short[] type, ReservierungenInfoList list)
        {
            if (type != null && (type.Length == 1 || !Array.Exists(type, t => t == (short)DispositionsTyp.AktiverAuftrag)))
            {
                var crossResis = GetCrossReservierungen(man, artikel, auspraegungId, inputChargen, type[0]);
                foreach (var item in list)
                {
                    // A cross entry with an empty charge fits any row, and otherwise charges are
                    // compared ignoring case. Only the first fitting entry is added to a row.
                    var crossResi = crossResis.Find(i => string.IsNullOrEmpty(i.Charge) || item.Charge.ToLower() == i.Charge.ToLower());
                    if (crossResi != null)
                    {
                        item.Reserved += crossResi.Reserved;
                        // Calculate runs again because Reserved changed after the row was first
                        // computed.
                        item.Calculate();
                    }
                }
            }
        }

        /// <summary>
        /// Sums MengeLager per charge over reservations that are not deleted and not temporary, for
        /// one ReservierungWirkung. The optional filters narrow the sum, and a null or empty charge
        /// array means all charges. vorPosId and versandeinheit filter only when greater than 0, so
        /// null and 0 both mean no filter.
        /// </summary>
        public static List<ChargePositionItem> GetChargenMengeReservierung(Mandant man, string artikel, int auspraegungId, int? vorPosId, short wirkung, string[] chargen, short[] type = null, long? versandeinheit = null)
        {
            // Null entries are removed before the IN list is built. If every entry is null the
            // array ends up empty, and the charge filter is left out.
            if (chargen != null && chargen.Contains(null)) chargen = chargen.Where(p => p != null).ToArray();
            var sql = "SELECT Charge, SUM(MengeLager) Menge " +
                " FROM abaReservierungen with (readuncommitted)" +
                " WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungId = @AuspraegungId";
            if (chargen != null && chargen.Length > 0)
            {
                sql += " and Charge in @chargen";
            }
            // Deleted and temporary reservations never count in these sums.
            sql += " " + "" + " AND ReservierungWirkung = @wirkung AND IstGeloescht = 0 AND IstTemporaer = 0";
            if (versandeinheit > 0) sql += " AND versandeinheit = @versandeinheit";
            if (vorPosId > 0) sql += " AND VorPosId = @VorPosId";
            // An empty but non-null type array still adds the Type IN filter.
            if (type != null) sql += " AND Type IN @type";
            // Grouping by Charge gives one item per charge that has matching rows, and charges
            // with no rows are missing from the list.
            sql += " " + "" + " GROUP BY Charge";
            return new List<ChargePositionItem>(man.MainDevice.Query<ChargePositionItem>(sql, new { Mandant = man.Id, Artikelnummer = artikel, AuspraegungId = auspraegungId, wirkung = wirkung, chargen, vorPosId, type, versandeinheit }));
        }

        /// <summary>
        /// Gives the total MengeLager over all charges, or over one charge when charge isn't blank.
        /// Unlike the per-charge query, any non-null vorPosId filters here, including 0.
        /// </summary>
        public static decimal GetMengeReservierung(Mandant man, ArtikelItem artikel, int auspraegungId, string charge, int? vorPosId, short wirkung, short[] type = null, long? versandeinheit = null)
        {
            var sql = "SELECT SUM(MengeLager) Menge " +
                " FROM abaReservierungen with (readuncommitted)" +
                " WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungId = @AuspraegungId AND ReservierungWirkung = @wirkung AND IstGeloescht = 0 AND IstTemporaer = 0";
            if (versandeinheit > 0) sql += " AND versandeinheit = @versandeinheit";
            if (vorPosId != null) sql += " AND VorPosId = @VorPosId";
            if (type != null) sql += " AND Type IN @type";
            if (!string.IsNullOrWhiteSpace(charge)) sql += " AND Charge = @Charge";
            return man.MainDevice.ExecuteScalar<decimal>(sql, new { Mandant = man.Id, Artikelnummer = artikel.Artikelnummer, AuspraegungId = auspraegungId, wirkung = wirkung, vorPosId, charge, type, versandeinheit });
        }

        /// <summary>
        /// Lists the distinct non-zero shipping units holding reservations of this Wirkung. Unlike
        /// the quantity queries, temporary reservations are not excluded here.
        /// </summary>
        public static IList<long> GetVersandeinheitenReservierung(Mandant man, ArtikelItem artikel, int auspraegungId, int? vorPosId, short wirkung, short[] type = null)
        {
            var sql = "SELECT Versandeinheit" +
                " FROM abaReservierungen with (readuncommitted)" +
                " WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungId = @AuspraegungId AND ReservierungWirkung = @wirkung AND IstGeloescht = 0 AND Versandeinheit != 0";
            if (vorPosId != null) sql += " AND VorPosId = @VorPosId";
            if (type != null) sql += " AND Type IN @type";
            sql += " " + "" + " GROUP BY Versandeinheit";
            var ret = new List<long>();
            ret.AddRange(man.MainDevice.Query<long>(sql, new { Mandant = man.Id, Artikelnummer = artikel.Artikelnummer, AuspraegungId = auspraegungId, wirkung = wirkung, vorPosId, type }));
            return ret;
        }

        /// <summary>
        /// Same distinct shipping-unit list, narrowed by charges and optionally by document,
        /// position and VorPosId. Null charges are removed, and an empty array leaves the charge
        /// filter out.
        /// </summary>
        public static IList<long> GetVersandeinheitenReservierung(Mandant man, ArtikelItem artikel, int auspraegungId, int? vorPosId, string[] chargen, short wirkung, short[] type = null, int? belId = null, int? belPosId = null)
        {
            if (chargen != null && chargen.Contains(null)) chargen = chargen.Where(p => p != null).ToArray();

            var sql = "SELECT Versandeinheit" +
                " FROM abaReservierungen with (readuncommitted)" +
                " WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungId = @AuspraegungId AND ReservierungWirkung = @wirkung";
            if (chargen != null && chargen.Length > 0)
            {
                sql += " and Charge in @chargen";
            }

            // Shipping unit 0 stands for no unit and is left out of the list.
            sql += " AND IstGeloescht = 0 AND Versandeinheit != 0";
            if (belId != null) sql += " AND BelID = @BelID";
            if (belPosId != null) sql += " AND BelPosID = @BelPosID";
            if (vorPosId != null) sql += " AND VorPosId = @VorPosId";
            if (type != null) sql += " AND Type IN @type";
            sql += " " + "" + " GROUP BY Versandeinheit";
            var ret = new List<long>();
            ret.AddRange(man.MainDevice.Query<long>(sql, new { Mandant = man.Id, Artikelnummer = artikel.Artikelnummer, AuspraegungId = auspraegungId, chargen, wirkung = wirkung, vorPosId, type, belId, belPosId }));
            return ret;
        }

        /// <summary>
        /// Builds the display rows: one per input charge when charges count, otherwise one total
        /// row from the other overload. Cross reservations are then added, and expiry colours are
        /// assigned. In the charge branch, inputChargen must not be null, because it is looped
        /// directly.
        /// </summary>
        public static ReservierungenInfoList GetReservierungInfo(Mandant man, ArtikelItem artikel, int auspraegungId, List<MengePositionItem> bestand, string[] inputChargen, short[] type = null, int? vorPosId = null)
        {
            var retList = new ReservierungenInfoList();
            // Only positions with a positive base quantity count as stock or storage places.
            var positive = bestand.Where(b => b.MengeBasis > 0).ToList();
            // Charge master records are loaded once and looked up per charge below.
            var chargen = ChargeData.GetChargen(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel.Artikelnummer, auspraegungId, inputChargen).ToList();
            var chargesReserved = GetChargenMengeReservierung(man, artikel.Artikelnummer, auspraegungId, vorPosId, (short)ReservierungWirkung.Bestandserhöhung, inputChargen, type);
            var chargesUsed = GetChargenMengeReservierung(man, artikel.Artikelnummer, auspraegungId, vorPosId, (short)ReservierungWirkung.Bestandsreduzierung, inputChargen, type);
            // Here this variable holds the stock-source setting, unlike the boolean of the same
            // name in GetCrossReservierungen.
            var zeichenbestand = (ReservierungDatenherkunftBestand)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250209339));
            // Charges count when the article is charge-managed with stock. They also count when
            // stock comes from shipping units and the article has any charge obligation other than
            // KeinePflicht.
            bool chargen1 = (artikel.Chargenpflicht == (short)belnetor.Shared.FromSage.ArtikelChargenPflicht.MitBestand || (zeichenbestand == ReservierungDatenherkunftBestand.Versandeinheiten && artikel.Chargenpflicht.GetValueOrDefault() != (short)belnetor.Shared.FromSage.ArtikelChargenPflicht.KeinePflicht));
            // A mandant setting picks which date from the charge's user fields is used as
            // Verfallsdatum.
            var mode = (ModusFarblicheDarstellungDatum)ConversionHelper.ToInt16(man.PropertyManager.GetValue(250209328));
            if (chargen1)
            {
                // A row is made for every input charge, even one with no stock or reservation.
                foreach (var c in inputChargen)
                {
                    var resInfo = new ReservierungInfo() { PosType = (short)ReservierungPosTyp.Artikel, Artikelnummer = artikel.Artikelnummer, AuspraegungId = auspraegungId, Charge = c };
                    resInfo.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), resInfo.UserDefinedFieldsClassName);
                    // Stock of the charge is summed over all positive positions, with the charge
                    // compared ignoring case.
                    positive.ForEach(x => resInfo.Bestand += x.Chargen.Where(y => y.Charge.ToLower() == c.ToLower()).Sum(z => z.Menge));
                    resInfo.LagerMengeneinheit = artikel.Lagermengeneinheit;
                    // Expires starts from the current time through ExpirationCalculator and can be
                    // moved later by SynchWithExistingReservierung.
                    resInfo.Expires = ExpirationCalculator.GetExpirationDate(man, DateTime.Now);
                    // Reserved and used amounts are found by exact charge match, while the stock
                    // above matched ignoring case.
                    var chX = chargesReserved.Find(cr => cr.Charge == c);
                    resInfo.Reserved = chX?.Menge ?? 0;
                    chX = chargesUsed.Find(cr => cr.Charge == c);
                    resInfo.ReservationUsed = chX?.Menge ?? 0;
                    // Positions are picked by a key lookup with the lowercased charge.
                    resInfo.LagerplaetzeIds.AddRange(positive.Where(x => ((KeyedCollection<string, ChargePositionItem>)x.Chargen).Contains(c.ToLower())).Select(b => b.LagerPlatzId));
                    resInfo.LagerplaetzeBezeichnung = String.Join(",", LagerData.LagerplatzToKurzbezeichnung(man, resInfo.LagerplaetzeIds.ToArray()));
                    var pos = positive.Where(s => ((KeyedCollection<string, ChargePositionItem>)s.Chargen).Contains(c.ToLower())).ToList();
                    // Each storage place gets its own entry with only this charge's quantity on
                    // it.
                    pos.ForEach(b => resInfo.Lagerplaetze.Add(new LagerPosition() { PlatzHandle = b.LagerPlatzId, Kurzbezeichnung = LagerData.LagerplatzToKurzbezeichnung(man, b.LagerPlatzId), MengeBasis = b.Chargen.Where(c1 => c1.Charge.ToLower() == c.ToLower()).Sum(c2 => c2.Menge), Mengeneinheit = artikel.Lagermengeneinheit }));
                    // Gives the shipping units that hold stock-raising reservations for this
                    // charge.
                    resInfo.Versandeinheiten.AddRange(GetVersandeinheitenReservierung(man, artikel, resInfo.AuspraegungId, null, new string[] { resInfo.Charge }, (short)ReservierungWirkung.Bestandserhöhung, type));
                    // SingleOrDefault throws if two master records carry the same charge.
                    var charge = chargen.SingleOrDefault(x => x.Charge == c);
                    // The status is "U" when a master record exists but its release state is none
                    // of the three checked. It is "G", "F" or "S" for Freigegeben, Gesperrt or
                    // Retourniert, and "F" when no master record exists.
                    resInfo.ChargeStatus = "U";
                    if (charge != null)
                    {
                        charge.UserDefinedFields.CopyTo(resInfo.UserDefinedFields);
                        // A production document id above 0 in the user field marks the charge as
                        // produced.
                        if (charge.UserDefinedFields.Contains("USER_FaBelID"))
                            resInfo.ChargeProduced = charge.UserDefinedFields["USER_FaBelID"].GetValue<int>() > 0;
                        FreigabeStatus freigabeStatus = ChargeData.GetFreigabeStatus(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, resInfo.Artikelnummer, auspraegungId, resInfo.Charge);
                        if (freigabeStatus == FreigabeStatus.Freigegeben)
                            resInfo.ChargeStatus = "G";
                        if (freigabeStatus == FreigabeStatus.Gesperrt)
                            resInfo.ChargeStatus = "F";
                        if (freigabeStatus == FreigabeStatus.Retourniert)
                            resInfo.ChargeStatus = "S";
                        resInfo.Verfallsdatum = charge.Verfallsdatum;
                        // In the three Restlaufzeit modes that read a user field, a null value
                        // falls back to the charge's Verfallsdatum. A missing field keeps the
                        // Verfallsdatum set just above.
                        switch (mode)
                        {
                            case ModusFarblicheDarstellungDatum.RestlaufzeitHersteller:
                                if (charge.UserDefinedFields.Contains("USER_AuslieferterminHersteller")) resInfo.Verfallsdatum = charge.UserDefinedFields["USER_AuslieferterminHersteller"].GetValue<DateTime>() ?? charge.Verfallsdatum;
                                break;

                            case ModusFarblicheDarstellungDatum.RestlaufzeitZentrallager:
                                if (charge.UserDefinedFields.Contains("USER_AuslieferterminZentrallager")) resInfo.Verfallsdatum = charge.UserDefinedFields["USER_AuslieferterminZentrallager"].GetValue<DateTime>() ?? charge.Verfallsdatum;
                                break;

                            case ModusFarblicheDarstellungDatum.RestlaufzeitVerkaufsstelle:
                                if (charge.UserDefinedFields.Contains("USER_AuslieferterminVerkaufsstelle")) resInfo.Verfallsdatum = charge.UserDefinedFields["USER_AuslieferterminVerkaufsstelle"].GetValue<DateTime>() ?? charge.Verfallsdatum;
                                break;

                            case ModusFarblicheDarstellungDatum.RestlaufzeitEndverbraucher://Endverbraucherdatum kann nicht existieren
                                resInfo.Verfallsdatum = charge.Verfallsdatum;
                                break;
                        }
                    }
                    else
                    {
                        resInfo.ChargeStatus = "F";
                    }

                    // Causers are filtered by this charge, because chargen1 is true in this
                    // branch.
                    resInfo.Verursacher = GetReservierungInfoVerursacher(man, artikel, auspraegungId, resInfo.Charge, chargen1);

                    // Calculate runs last, after stock, reserved and used amounts are all set.
                    resInfo.Calculate();
                    retList.Add(resInfo);
                }
            }
            else
            {
                // Without charges, one total row is built, and inputChargen is not passed on.
                retList = GetReservierungInfo(man, artikel, auspraegungId, 0, bestand, type);
            }
            // Cross reservations are added on top of the reserved amounts read from the table.
            AddCrossReservierung(man, artikel, auspraegungId, inputChargen, type, retList);
            // Colours need Charge and Verfallsdatum, so this runs after the rows are complete.
            InitColors(man, retList);
            return retList;
        }

        /// <summary>
        /// Turns each row into one clone per reserved shipping unit of its charge. A row whose
        /// charge has no such unit is dropped. Each clone's reserved and used amounts count only
        /// reservations of that unit.
        /// </summary>
        public static ReservierungenInfoList GetReservierungInfoVEs(Mandant man, ArtikelItem artikel, int auspraegungId, ReservierungenInfoList resInfoList, string[] inputChargen, short[] type = null, int? belId = null, int? belPosId = null)
        {
            var retList = new ReservierungenInfoList();
            foreach (var resInfo in resInfoList)
            {
                var veReserved = GetVersandeinheitenReservierung(man, artikel, auspraegungId, null, new string[] { resInfo.Charge }, (short)ReservierungWirkung.Bestandserhöhung, type, belId, belPosId);
                if (!veReserved.Any()) continue;
                foreach (var veRes in veReserved)
                {
                    // Amounts are queried for all input charges with this unit, and the row's own
                    // charge is then picked by exact match.
                    var chargesReserved = GetChargenMengeReservierung(man, artikel.Artikelnummer, auspraegungId, null, (short)ReservierungWirkung.Bestandserhöhung, inputChargen, type, veRes);
                    var chargesUsed = GetChargenMengeReservierung(man, artikel.Artikelnummer, auspraegungId, null, (short)ReservierungWirkung.Bestandsreduzierung, inputChargen, type, veRes);
                    var newRes = new ReservierungInfo();
                    newRes = resInfo.Clone();
                    newRes.Versandeinheit = veRes;
                    // The clone stands for a single unit, so its list of units is emptied.
                    newRes.Versandeinheiten = new List<long>();
                    var chX = chargesReserved.Find(c => c.Charge == resInfo.Charge);
                    newRes.Reserved = chX?.Menge ?? 0;
                    chX = chargesUsed.Find(c => c.Charge == resInfo.Charge);
                    newRes.ReservationUsed = chX?.Menge ?? 0;
                    // Calculate runs again on each clone because Reserved and ReservationUsed were
                    // replaced.
                    newRes.Calculate();
                    retList.Add(newRes);
                }
            }
            return retList;
        }

        /// <summary>
        /// Builds one total row with no charge: stock summed over positive positions, and reserved
        /// and used amounts over all charges. It also adds every storage place, the shipping units,
        /// and the causers for all charges. Cross reservations are then added with no charge
        /// filter.
        /// </summary>
        public static ReservierungenInfoList GetReservierungInfo(Mandant man, ArtikelItem artikel, int auspraegungId, int? vorPosId, List<MengePositionItem> bestand, short[] type = null)
        {
            var positive = bestand.Where(b => b.MengeBasis > 0).ToList();
            var resInfo = new ReservierungInfo() { PosType = (short)ReservierungPosTyp.Artikel, Artikelnummer = artikel.Artikelnummer, AuspraegungId = auspraegungId };
            // The summed base quantity is converted by MengenCalculator to the Lagerplaetze
            // quantity kind of the article.
            resInfo.Bestand = new MengenCalculator(artikel).GetMenge(positive.Sum(x => x.MengeBasis), belnetor.Shared.FromSage.ArtikelMengenart.Lagerplaetze);
            resInfo.LagerMengeneinheit = artikel.Lagermengeneinheit;
            resInfo.Expires = ExpirationCalculator.GetExpirationDate(man, DateTime.Now);
            resInfo.Reserved = GetMengeReservierung(man, artikel, auspraegungId, null, null, (short)ReservierungWirkung.Bestandserhöhung, type);
            resInfo.ReservationUsed = GetMengeReservierung(man, artikel, auspraegungId, null, null, (short)ReservierungWirkung.Bestandsreduzierung, type);
            // A row with no charge always has status "F".
            resInfo.ChargeStatus = "F";
            resInfo.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), resInfo.UserDefinedFieldsClassName);
            resInfo.LagerplaetzeIds.AddRange(positive.Select(b => b.LagerPlatzId));
            resInfo.LagerplaetzeBezeichnung = String.Join(",", LagerData.LagerplatzToKurzbezeichnung(man, resInfo.LagerplaetzeIds.ToArray()));
            resInfo.Versandeinheiten.AddRange(GetVersandeinheitenReservierung(man, artikel, auspraegungId, null, (short)ReservierungWirkung.Bestandserhöhung, type));
            positive.ForEach(b => resInfo.Lagerplaetze.Add(new LagerPosition() { PlatzHandle = b.LagerPlatzId, Kurzbezeichnung = LagerData.LagerplatzToKurzbezeichnung(man, b.LagerPlatzId), MengeBasis = b.MengeBasis, Mengeneinheit = artikel.Lagermengeneinheit }));
            // An empty charge with mitChargen false returns causers for every charge.
            resInfo.Verursacher = GetReservierungInfoVerursacher(man, artikel, auspraegungId, String.Empty, false);
            resInfo.Calculate();
            var retList = new ReservierungenInfoList()
            {
                resInfo
            };
            AddCrossReservierung(man, artikel, auspraegungId, null, type, retList);
            return retList;
        }


        /// <summary>
        /// Gives each charge row a colour from how much time is left until its Verfallsdatum, using
        /// mandant settings for the time unit, three thresholds and four colour values. Rows
        /// without a charge get Farbnummern.None and no colour.
        /// </summary>
        private static void InitColors(Mandant man, List<ReservierungInfo> resInfos)
        {
            string einheit = ConversionHelper.ToString(man.PropertyManager.GetValue(250209303));
            int periodRed = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250209304));
            int periodOrange = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250209305));
            int periodYellow = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250209306));
            int colorRed = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250209311));
            int colorOrange = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250209312));
            int colorYellow = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250209313));
            int colorDefault = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250209314));
            foreach (ReservierungInfo resInfo in resInfos)
            {
                // Every row starts at None, so a row skipped below keeps None.
                resInfo.ColorNumber = Integration.Reservierung.Const.Enums.Farbnummern.None;
                if (string.IsNullOrEmpty(resInfo.Charge))//Die letzte Spalte
                    continue;
                // A row with no expiry date stays at None when its first storage place id is not
                // 0. Otherwise it gets the default colour as Color4.
                if (!resInfo.Verfallsdatum.HasValue)// wenn kein Verfall eingetragen ist oder es ein zusätzlich eingetragener Artikel ohne Ablaufdatum ist
                {
                    if (resInfo.LagerplaetzeIds != null && resInfo.LagerplaetzeIds.Count > 0 && resInfo.LagerplaetzeIds[0] != 0)
                        continue;
                    resInfo.Color = colorDefault;
                    resInfo.ColorNumber = Integration.Reservierung.Const.Enums.Farbnummern.Color4;
                    continue;
                }
                // daysLeft is counted in the unit setting. Any unit other than d, wk, ww or m
                // leaves it null, and then no comparison below is true, so no colour is set.
                int? daysLeft = null;
                switch (einheit.ToLower())
                {
                    case "d":
                        daysLeft = (int)Math.Truncate((resInfo.Verfallsdatum.GetValueOrDefault() - DateTime.Now).TotalDays);
                        break;
                    case "wk":
                    case "ww":
                        daysLeft = (int)Math.Truncate((resInfo.Verfallsdatum.GetValueOrDefault() - DateTime.Now).TotalDays / 7);
                        break;
                    case "m":
                        // Whole months left. For example, expiry month 3 and current month 1 of
                        // the same year, with expiry day 10 before today's day 15, give 12·0 + 3 −
                        // 1 − 1 + 0 = 1.
                        daysLeft = (12 * (resInfo.Verfallsdatum.GetValueOrDefault().Year - DateTime.Now.Year) + resInfo.Verfallsdatum.GetValueOrDefault().Month) - DateTime.Now.Month - 1 + ((resInfo.Verfallsdatum.GetValueOrDefault().Day < DateTime.Now.Day) ? 0 : 1);
                        break;
                }

                // The checks run yellow, orange, red, and each one overrides the last. Example:
                // red 7, orange 14, yellow 30 and 10 left set yellow, then orange, and orange
                // stays.
                if (daysLeft <= periodYellow)
                {
                    resInfo.Color = colorYellow;
                    resInfo.ColorNumber = Integration.Reservierung.Const.Enums.Farbnummern.Color3;
                }
                if (daysLeft <= periodOrange)
                {
                    resInfo.Color = colorOrange;
                    resInfo.ColorNumber = Integration.Reservierung.Const.Enums.Farbnummern.Color2;
                }
                if (daysLeft <= periodRed)
                {
                    resInfo.Color = colorRed;
                    resInfo.ColorNumber = Integration.Reservierung.Const.Enums.Farbnummern.Color1;
                }
            }
        }


        /// <summary>
        /// Brings each row up to date with reservations held in memory. Loaded totals and
        /// already-loaded reservations are taken off, and current non-temporary totals are added.
        /// Entries of the reserved list then lend the row their id, dates, quantity and document
        /// data. wirkung decides whether Reserved or ReservationUsed changes, and any other value
        /// changes neither. Example: 10 from the table, 4 loaded, 6 now gives 12.
        /// </summary>
        internal static void SynchWithExistingReservierung(ReservierungWirkung wirkung, ReservierungenInfoList resInfoList, ReservierungenList reserved, ReservierungenList reservedLoaded, List<Items.Reservierung> resTotal, List<Items.Reservierung> resLoadedTotal)
        {
            foreach (ReservierungInfo resInfo in resInfoList)
            {
                // Only rows without a shipping unit are adjusted, and every row still gets
                // Calculate at the end.
                if (!resInfo.Versandeinheit.HasValue && resInfo.Versandeinheit.GetValueOrDefault() == 0)//Versandeinheiten hier nicht berücksichtigen?
                {
                    // Null, empty and blank charges all compare as "", so the total row matches
                    // reservations without a charge.
                    foreach (Items.Reservierung res in resLoadedTotal.Where(r => (string.IsNullOrWhiteSpace(r.Charge) ? "" : r.Charge) == (string.IsNullOrWhiteSpace(resInfo.Charge) ? "" : resInfo.Charge)))
                    {
                        if (wirkung == ReservierungWirkung.Bestandserhöhung)
                            resInfo.Reserved -= res.MengeLager.GetValueOrDefault();
                        if (wirkung == ReservierungWirkung.Bestandsreduzierung)
                            resInfo.ReservationUsed -= res.MengeLager.GetValueOrDefault();

                        // The first positive place id found is kept, and later ones don't replace
                        // it.
                        if (resInfo.PlatzID <= 0 && res.PlatzID > 0)//das ist damit ein Zusatzartikel keine Platz haben kann
                            resInfo.PlatzID = res.PlatzID.GetValueOrDefault();
                    }

                    foreach (Items.Reservierung res in resTotal.Where(r => (string.IsNullOrWhiteSpace(r.Charge) ? "" : r.Charge) == (string.IsNullOrWhiteSpace(resInfo.Charge) ? "" : resInfo.Charge)))
                    {
                        // Temporary reservations are skipped here because the table sums already
                        // exclude them.
                        if (res.IstTemporaer)
                            continue;
                        if (wirkung == ReservierungWirkung.Bestandserhöhung)
                            resInfo.Reserved += res.MengeLager.GetValueOrDefault();
                        if (wirkung == ReservierungWirkung.Bestandsreduzierung)
                            resInfo.ReservationUsed += res.MengeLager.GetValueOrDefault();

                        if (resInfo.PlatzID <= 0 && res.PlatzID > 0)//das ist damit ein Zusatzartikel keine Platz haben kann
                            resInfo.PlatzID = res.PlatzID.GetValueOrDefault();
                    }

                    foreach (Items.Reservierung res in reservedLoaded.Where(r => (string.IsNullOrWhiteSpace(r.Charge) ? "" : r.Charge) == (string.IsNullOrWhiteSpace(resInfo.Charge) ? "" : resInfo.Charge)))
                    {
                        if (wirkung == ReservierungWirkung.Bestandserhöhung)
                            resInfo.Reserved -= res.MengeLager.GetValueOrDefault();
                        if (wirkung == ReservierungWirkung.Bestandsreduzierung)
                            resInfo.ReservationUsed -= res.MengeLager.GetValueOrDefault();

                        if (resInfo.PlatzID <= 0 && res.PlatzID > 0)//das ist damit ein Zusatzartikel keine Platz haben kann
                            resInfo.PlatzID = res.PlatzID.GetValueOrDefault();
                    }

                    // The row has no shipping unit here, so only entries whose unit is null or 0
                    // match.
                    foreach (Items.Reservierung res in reserved.Where(r => (string.IsNullOrWhiteSpace(r.Charge) ? "" : r.Charge) == (string.IsNullOrWhiteSpace(resInfo.Charge) ? "" : resInfo.Charge) && (r.Versandeinheit.HasValue ? r.Versandeinheit.GetValueOrDefault() : 0) == (resInfo.Versandeinheit.HasValue ? resInfo.Versandeinheit.GetValueOrDefault() : 0)))
                    {

                        if (Renlarex.Core.Tools.DateTimeHelper.IsValidDate(res.Ablaufdatum))
                        {
                            if (!Renlarex.Core.Tools.DateTimeHelper.IsValidDate(resInfo.Expires))
                                resInfo.Expires = res.Ablaufdatum;
                            else
                            {
                                // Temporary entries never push Expires later here.
                                if (!res.IstTemporaer && resInfo.Expires < res.Ablaufdatum)//das soll nicht für Artikel der Verkaufskommi gelten
                                {
                                    resInfo.Expires = res.Ablaufdatum;
                                }
                            }
                        }

                        resInfo.ReservierungsId = res.ReservierungsId;
                        // An id of 0 means the reservation is not stored yet. Its quantity is
                        // removed only while the reserved or used figure covers it, so that
                        // figure does not go below zero.
                        if (res.ReservierungsId == 0)//Wenn abaReservierungen-Eintrag da ist oder hier geschrieben wird dann ist schon noch temporär, wird nämlich oben schon geholt aber in den Listen und Tabellen ist noch alles richtig und es soll auch nicht gesynct werden
                        {
                            if (wirkung == ReservierungWirkung.Bestandserhöhung && resInfo.Reserved >= res.MengeLager.GetValueOrDefault())
                                resInfo.Reserved -= res.MengeLager.GetValueOrDefault();
                            if (wirkung == ReservierungWirkung.Bestandsreduzierung && resInfo.ReservationUsed >= res.MengeLager.GetValueOrDefault())
                                resInfo.ReservationUsed -= res.MengeLager.GetValueOrDefault();

                        }
                        if (res.Versandeinheit.HasValue && res.Versandeinheit.GetValueOrDefault() > 0)//wenn schon mal reserviert, Versandeinheitenmodus
                        {
                            if (wirkung == ReservierungWirkung.Bestandserhöhung)
                                resInfo.Reserved = res.MengeLager.GetValueOrDefault();
                            if (wirkung == ReservierungWirkung.Bestandsreduzierung)
                                resInfo.ReservationUsed = res.MengeLager.GetValueOrDefault();
                        }

                        // A temporary entry marks the row temporary and passes on its
                        // ErfassungsKey.
                        if (res.IstTemporaer)//diese Reservierung hat noch einen offenen Artikel, wegen dem man verhindern möchte sie zu löschen
                        {
                            resInfo.IstTemporaer = res.IstTemporaer;
                            resInfo.ErfassungsKey = res.ErfassungsKey;
                        }

                        // With several matching entries, the values of the last one win.
                        resInfo.Expires = res.Ablaufdatum;
                        resInfo.Reserve = res.MengeLager.GetValueOrDefault();

                        if (resInfo.PlatzID <= 0 && res.PlatzID > 0)//das ist damit ein Zusatzartikel keine Platz haben kann
                            resInfo.PlatzID = res.PlatzID.GetValueOrDefault();
                        resInfo.Versandeinheit = res.Versandeinheit;


                        // Document and MDE ids are taken from the entry so the row can be traced
                        // back to it.
                        resInfo.Belegjahr = res.Belegjahr;
                        resInfo.StId = res.StId;
                        resInfo.MdeBelId = res.MdeBelId;
                        resInfo.MdeBelPosId = res.MdeBelPosId;
                    }
                }
                // Calculate runs for every row, including those not adjusted.
                resInfo.Calculate();
            }
        }

        /// <summary>
        /// Lists each reservation of the article and variant together with article decimals and its
        /// source document. Sales document positions are tagged Type 0, and for Stuecklistentyp 2
        /// the parts-list component's article is used. Production order positions are tagged Type
        /// 70. The left join keeps reservations with no matching document, leaving their document
        /// fields null. Unlike the other queries, deleted and temporary reservations are not
        /// filtered out.
        /// </summary>
        public static List<ReservierungInfoVerursacher> GetReservierungInfoVerursacher(Mandant man, ArtikelItem artikel, int auspraegungId, string charge, bool mitChargen)
        {
            try
            {
                var sql = (@"select r.ReservierungsID, r.Type, r.BelID, r.BelPosID, r.BelPosStID, r.VorPosID, r.MengeBasis, r.MengeLager, r.ErstelltDatum, r.Ablaufdatum, r.StatusBenutzer, r.StatusDatum,
                      a.DezimalstellenBasis as MengeBasisNks, a.DezimalstellenLager as MengeLagerNks, a.Basismengeneinheit, a.Lagermengeneinheit, belege.Belegjahr, belege.Belegnummer, belege.Kunde, belege.KundeMatchcode, belege.Position, belege.Belegart, belege.Stuecklistentyp, belege.Artikelnummer, belege.AuspraegungId
                      from abaReservierungen r with(readuncommitted) 
                      inner join ELBELORArtikel a with(readuncommitted) on a.Mandant = r.Mandant and a.Artikelnummer = r.Artikelnummer 
                      left join (Select b.Mandant, 0 as Type, b.BelID, p.BelPosID, s.BelPosStID, b.Belegjahr, b.Belegnummer, b.A0Empfaenger as Kunde, b.A0Matchcode as KundeMatchcode, convert(varchar(50),p.Position) as Position, b.Belegart,
			                    p.StuecklistenTyp, iif(p.Stuecklistentyp = 2, s.Artikelnummer, p.Artikelnummer) as Artikelnummer, iif(p.Stuecklistentyp = 2, s.AuspraegungId, p.AuspraegungId) as AuspraegungId
			                    from KHKVKBelege b with(readuncommitted) 
			                    inner join KHKVKBelegePositionen p with(readuncommitted) 
				                    on p.Mandant = b.Mandant  
				                    and p.BelID = b.BelID 
			                    left join KHKVKBelegeStuecklisten s with(readuncommitted) 
				                    on s.Mandant = p.Mandant  
				                    and s.BelID = p.BelID  
				                    and s.BelPosID = p.BelPosID
		                    union
			                    Select b.Mandant, 70 as Type, b.BelID, p.BelPosID, 0 as BelPosStID, b.Belegjahr, b.BelID, null as Kunde, null as KundeMatchcode, convert(varchar(50),p.Position) as Position, 'Fertigungsauftrag' AS Belegart, 
			                     0 as StuecklistenTyp, p.RessourceNummer as Artikelnummer, p.AuspraegungId as AuspraegungId
			                    from ELBELORPpsFaBelege b with(readuncommitted) 
			                    inner join ELBELORPpsFaBelegePositionen p with(readuncommitted) 
				                    on p.Mandant = b.Mandant  
				                    and p.BelID = b.BelID) as belege 
                      on belege.Mandant = r.Mandant 
                       and belege.Type = r.Type  
                       and belege.BelID = r.BelID  
                       and belege.BelPosID = r.BelPosID  
                       and isnull(belege.BelPosStID,0) = isnull(r.BelPosStID,0)  
                       and belege.Artikelnummer = r.Artikelnummer  
                       and belege.AuspraegungID = r.AuspraegungID
                      where r.Mandant = @Mandant  
                       and r.Artikelnummer = @Artikelnummer
                       and r.AuspraegungID = @AuspraegungId");
                // Without mitChargen, reservations of every charge are returned.
                if (mitChargen)
                    sql += " and r.Charge = @Charge";

                var result = man.MainDevice.Query<ReservierungInfoVerursacher>(sql, new { Mandant = man.Id, Artikelnummer = artikel.Artikelnummer, AuspraegungId = auspraegungId, Charge = charge, MengeBasisNks = artikel.DezimalstellenBasis, MengeLagerNks = artikel.DezimalstellenLager }).ToList();
                return result;
            }
            catch (Exception ex)
            {
                // The exception is logged and then passed on to the caller.
                Logging.TraceLog.LogException(ex);
                throw ex;
            }
        }
    }
}
