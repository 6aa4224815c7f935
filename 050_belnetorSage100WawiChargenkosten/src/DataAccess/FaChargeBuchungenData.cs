/*
 * Gathers the batches reported back on a production order, together with their costs and any
 * postings already stored, and supplies the booking session and ledger accounts needed to post
 * them. GetFaChargen runs a grouped query over the feedback, feedback-batch, order and batch
 * tables, then hands each batch to LoadKostenCharge. That method turns the batch's stored cost
 * record into one cost entry per cost type, each with the account read from the client's settings.
 * InitBelegFibu then links the postings found by FaBelegFibuData to those entries by cost type,
 * which lets later steps tell new postings from processed ones. Exceptions in the public methods
 * are logged and rethrown unchanged.
 */
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Shared.Data;
using belnetor.Shared.Data.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
    public static class FaChargeBuchungenData
    {
        /// <summary>
        /// Restricts the feedback rows to one client and one order, and to a single Typ value.
        /// </summary>
        const string Clause = "r.Mandant = @Mandant AND r.BelId = @BelId and r.Typ = 6";

        /// <summary>
        /// Reuses the session that GetCurrentHandle returns for the period, text, date and posting
        /// circle; only when that handle is 0 is a new session opened with the same values.
        /// </summary>
        public static int GetSitzungsHandle(Mandant man, DateTime appDate, int periode)
        {
            try
            {
                using (Sitzung sitzung = new Sitzung(man))
                {
                    // The remark text includes the application date, so sessions for different
                    // dates carry different remarks.
                    string bemerkung = "Kosten Chargen " + ConversionHelper.ToString(appDate);
                    var buchKreis = GetBuchungsKreis(man);
                    int sitHan = sitzung.GetCurrentHandle(periode, bemerkung, appDate, buchKreis, 0, man.Benutzer.Name, true, true);

                    if (sitHan == 0)
                        sitHan = sitzung.GetNewHandle(periode, bemerkung, appDate, buchKreis, 0, man.Benutzer.Name);

                    return sitHan;
                }
            }
            catch (Exception ex)
            {
                ex.LogException();
                // A bare throw keeps the original stack trace after logging.
                throw;
            }
        }
        /// <summary>
        /// The posting circle is read from a client property and converted to a short.
        /// </summary>
        static short GetBuchungsKreis(Mandant man)
        {
            return man.PropertyManager.GetValue(250201011).ToInt16();
        }
        /// <summary>
        /// Each cost type maps to its own client property holding the ledger account; any type not
        /// listed, Manuell among them, yields an empty string.
        /// </summary>
        static string GetSachKonto(Mandant man, ChargenkostenEnum.KostenType kosten)
        {
            switch (kosten)
            {
                case ChargenkostenEnum.KostenType.ArbeitsplatzArbeitsplatz:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201004));
                case ChargenkostenEnum.KostenType.ArbeitsplatzLohn:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201036));
                case ChargenkostenEnum.KostenType.Fremdfertigung:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201005));
                case ChargenkostenEnum.KostenType.Kosten:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201006));
                case ChargenkostenEnum.KostenType.Material:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201007));
                case ChargenkostenEnum.KostenType.StillStandArbeitsplatz:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201008));
                case ChargenkostenEnum.KostenType.StillStandLohn:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201037));
                case ChargenkostenEnum.KostenType.Verschnitt:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201009));
                case ChargenkostenEnum.KostenType.Werkzeug:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201010));
                case ChargenkostenEnum.KostenType.Zusatzkosten:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201052));
                case ChargenkostenEnum.KostenType.MengeFertigmeldung:
                    return ConversionHelper.ToString(man.PropertyManager.GetValue(250201038));
            }
            return "";
        }

        /// <summary>
        /// Each grouped row becomes one FaCharge, and every one of them is loaded with its costs
        /// and stored postings before the list is returned.
        /// </summary>
        public static IList<FaCharge> GetFaChargen(Mandant man, int belId)
        {
            try
            {
                var sql = GetSelectString(man);
                var parameters = new { Mandant = man.Id, BelId = belId };
                var chargen = GenericDeviceDapper.Query<FaCharge>(man.MainDevice, sql, parameters).ToList();
                foreach (var item in chargen)
                    LoadKostenCharge(man, item);
                return chargen;
            }
            catch (Exception ex)
            {
                ex.LogException();
                throw;
            }
        }

        private static string GetSelectString(Mandant man)
        {
            // Rows are read without waiting for locks; batch quantities are summed per order,
            // article, variant, batch, cost centre and cost unit. Cost centre and cost unit come
            // from the batch record when set there and fall back to the order's values.
            string sql = "SELECT DISTINCT r.Mandant, r.BelId AS FaBelId, r.Artikelnummer, r.AuspraegungID AS AuspraegungId, rc.Charge, isnull(c.USER_Kostenstelle, b.Kostenstelle) AS KostenStelle, isnull(c.USER_Kostentraeger, b.Kostentraeger) AS KostenTraeger, SUM(rc.Menge) AS Menge " +
                    "FROM ELBELORPpsRueckmeldungen r with (readuncommitted) " +
                    "INNER JOIN ELBELORPpsRueckmeldungenChargen rc with (readuncommitted)  ON r.Mandant = rc.Mandant AND r.RueckmeldungID = rc.RueckmeldungID " +
                    "INNER JOIN ELBELORPpsFaBelege b with (readuncommitted)  ON b.Mandant = r.Mandant AND b.BelID = r.BelID " +
                    "INNER JOIN ELBELORChargen c with (readuncommitted)  ON r.Mandant = c.Mandant AND r.Artikelnummer = c.Artikel and rc.Charge = c.Charge";
            // The variant condition is added to the join with the batch table only when the
            // database schema has that column, so the same query works with and without variants.
            if (belnetor.Shared.Data.Data.DataSchemaHelper.AuspraegungIdExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction()))
                sql += " and r.AuspraegungID = c.AuspraegungID";
            // WHERE and GROUP BY must follow the last join condition, which is why they are
            // appended only after the optional variant check.
            sql += $" WHERE {Clause}";
            sql += " GROUP BY r.Mandant, r.BelId, r.Artikelnummer, r.AuspraegungID, rc.Charge, isnull(c.USER_Kostenstelle, b.Kostenstelle), isnull(c.USER_Kostentraeger, b.Kostentraeger)";
            return sql;
        }

        /// <summary>
        /// When no cost record exists for the batch, no cost entries are added, but stored postings
        /// are still looked up; with no entries to match they stay unlinked.
        /// </summary>
        private static void LoadKostenCharge(Mandant man, FaCharge faCharge)
        {
            var chKostens = ChargenKostenData.Get(man, faCharge.Artikelnummer, faCharge.AuspraegungId, faCharge.Charge);
            if (chKostens != null)
            {
                // GetValueOrDefault turns a missing amount into 0, so every listed cost type gets
                // an entry even when its value is null.
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.KostenArbeitsplatz.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.ArbeitsplatzArbeitsplatz,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.ArbeitsplatzArbeitsplatz)
                });
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.KostenArbeitsplatzLohn.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.ArbeitsplatzLohn,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.ArbeitsplatzLohn)
                });
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.KostenMaterial.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.Material,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.Material)
                });
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.KostenKosten.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.Kosten,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.Kosten)
                });
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.KostenFremdfertigung.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.Fremdfertigung,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.Fremdfertigung)
                });
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.KostenStillstand.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.StillStandArbeitsplatz,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.StillStandArbeitsplatz)
                });
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.KostenStillstandLohn.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.StillStandLohn,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.StillStandLohn)
                });
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.KostenWerkzeug.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.Werkzeug,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.Werkzeug)
                });

                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.KostenVerschnitt.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.Verschnitt,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.Verschnitt)
                });
                // The finished-quantity entry always has cost 0; only its cost type and account
                // are set here.
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = 0,
                    KostenType = ChargenkostenEnum.KostenType.MengeFertigmeldung,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.MengeFertigmeldung)
                });
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.Zusatzkosten.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.Zusatzkosten,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.Zusatzkosten)
                });
                // The Manuell entry takes the same amount and account as Zusatzkosten, since
                // GetSachKonto has no account of its own for Manuell.
                faCharge.ChargeKosten.Add(new FaChargeKosten()
                {
                    Kosten = chKostens.Zusatzkosten.GetValueOrDefault(),
                    KostenType = ChargenkostenEnum.KostenType.Manuell,
                    StatistikSachKonto = GetSachKonto(man, ChargenkostenEnum.KostenType.Zusatzkosten)
                });
            }
            InitBelegFibu(man, faCharge);
        }

        /// <summary>
        /// Links each stored posting to the first cost entry with the same cost type; postings
        /// whose cost type has no entry are dropped.
        /// </summary>
        private static void InitBelegFibu(Mandant man, FaCharge faCharge)
        {
            var list = FaBelegFibuData.GetList(man, faCharge.FaBelId, faCharge.Artikelnummer, faCharge.AuspraegungId, faCharge.Charge);
            foreach (var item in list)
            {
                // ToList makes a copy of ChargeKosten so that List.Find can be used; the entries
                // in the copy are the ones held by the batch, so BuchungProcessed is set on them.
                var cost = faCharge.ChargeKosten.ToList().Find(x => x.KostenType == item.KostenType);
                if (cost != null)
                    cost.BuchungProcessed = item;
            }
        }
    }
}
