/*
 * Builds reservation info for a Beleg position or a Stueckliste component, writes edited info back
 * as Reservierung records, and creates reservations from the Charge entries already on a Beleg.
 * Get loads the article, reads stock quantities (restricted to Charges reserved on the Auftrag, or
 * the full stock plus expected EK and PPS quantities) and can drop Charges that fail the customer
 * analysis tolerance check. It then hands the quantities to ReservierungInfoData, syncs the result
 * with the reservations of the same article on the whole Beleg, and filters it by release status.
 * Set matches the edited list against the loaded reservations and stores them through
 * ReservierungDataAbf.SetAbf. FillFromIsBeleg runs only for a Negativ wirkung; it walks positions
 * and nested Stuecklisten, calls Get for each, and caps each reservation by the quantity still
 * open in the matching info entry.
 */
namespace belnetor.Sage100.Integration.Reservierung.Data
{
    using System;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Integration.Lager;
    using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
    using belnetor.Sage100.Integration.Reservierung.Items;
    using belnetor.Shared;
    using belnetor.Shared.Data;
    using belnetor.Shared.FromSage;
    using Renlarex.OfficeLine.Data;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Wawi.BelegBasic;
    using Renlarex.OfficeLine.Wawi.BelegEngine;
    using Renlarex.OfficeLine.Wawi.Tools;
    using static belnetor.Sage100.Integration.Telrirel.BelegPositionExt;
    using static belnetor.Sage100.Integration.Lager.LagerpositionExt;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Shared;
    using belnetor.Sage100.Integration.Reservierung.Helper;
    using System.Collections.Generic;
    using System.Linq;
    using ArtikelMengen = belnetor.Shared.FromSage.ArtikelMengen;

    /// <summary>
    /// Stateless static class; its two constants are its only fields, and every method gets the
    /// Mandant and its MainDevice passed in.
    /// </summary>
    public static class ReservierungInfoDataAbf
    {
        /// <summary>
        /// ChargenPflicht value that makes an item Charge-bound in every herkunft; with
        /// Versandeinheiten as herkunft, any value other than ChargenpflichtNein does so too.
        /// </summary>
        private const short ChargenpflichtPflicht = 3;

        /// <summary>
        /// A position with this ChargenPflicht value is never treated as Charge-bound, not even
        /// when herkunft is Versandeinheiten.
        /// </summary>
        private const short ChargenpflichtNein = 0;

        /// <summary>
        /// Returns the given chargen without nulls and without every Charge whose top-ranked
        /// analysis rule fails the tolerance check for at least one Merkmal. Three cases return the
        /// input unchanged: it is empty, the database function dalnoViaAnalysenWertInToleranz does
        /// not exist, or no rule row applies. Charges without any analysis row are kept.
        /// </summary>
        private static string[] GetChargenAnalysenKtoApproved(Mandant man, string artikel, int auspraegungId, string artikelgruppe, string[] chargen, string konto, string kontoGruppe)
        {
            string[] chargen2Filter;

            // An empty array returns at once, before any database access and before the null
            // removal below.
            if (chargen.Length == 0)
            {
                return chargen;
            }

            // Nulls are stripped because the quote escaping below calls Replace on each entry,
            // which would throw on null.
            if(chargen.Contains(null))
            {
                chargen = chargen.Where(p => p != null).ToArray();
            }

            var realConnection = man.MainDevice.RealConnection();
            var realTransaction = man.MainDevice.RealTransaction();

            // Without the tolerance function in the schema no filtering is possible, so every
            // non-null Charge passes.
            if (!DataSchemaHelper.ObjectExists(realConnection, realTransaction, "dalnoViaAnalysenWertInToleranz"))
            {
                return chargen;
            }

            // Probe query: it only tests whether any rule applies. Kto, KtoGruppe, Artikelnummer
            // and Artikelgruppe each match when the column is NULL or '*', because both are
            // replaced by the parameter itself, or when the column equals the parameter.
            // AuspraegungID matches when it is NULL or equal. With an empty konto, a matching row
            // whose Kto is NULL yields '' and is treated as no match.
            var sql = "select distinct isnull(ak.Kto, @Konto" +
                        ") from abaArtikelAnalysenMerkmaleKto ak with(readuncommitted) " +
                        " where ak.Mandant = @Mandant " +
                        "  and case isnull(ak.Kto,'*') when '*' then @Konto else isnull(ak.Kto, @Konto) end = @Konto " +
                        "  and case isnull(ak.KtoGruppe,'*') when '*' then @KontoGruppe else isnull(ak.KtoGruppe, @KontoGruppe) end = @KontoGruppe " +
                        "  and case isnull(ak.Artikelnummer,'*') when '*' then @Artikel else isnull(ak.Artikelnummer, @Artikel) end = @Artikel " +
                        "  and case isnull(ak.Artikelgruppe,'*') when '*' then @Artikelgruppe else isnull(ak.Artikelgruppe, @Artikelgruppe) end = @Artikelgruppe " +
                        "  and isnull(ak.AuspraegungID, @AuspraegungId) = @AuspraegungId";

            // Null inputs become empty strings because a NULL parameter would make each equality
            // comparison unknown and match no row.
            var anaParam = new
            {
                Mandant = man.Id,
                AuspraegungId = auspraegungId,
                Chargen = chargen,
                Konto = konto ?? string.Empty,
                KontoGruppe = kontoGruppe ?? string.Empty,
                Artikel = artikel ?? string.Empty,
                Artikelgruppe = artikelgruppe ?? string.Empty
            };

            // Only the first distinct value is read, and only whether it is blank matters; despite
            // the name it holds an account string, not a count.
            var toleranzKtoCount = man.MainDevice.QueryFirstOrDefault<string>(sql, anaParam);

            if(string.IsNullOrWhiteSpace(toleranzKtoCount))
            {
                return chargen;
            }

            // Yields one row per analysis result of this Artikelnummer and AuspraegungID, joined
            // to every applicable rule and its Merkmal Type. The scalar function compares the
            // Istwert with the rule's Sollwert and absolute min and max as number, text or date.
            // ROW_NUMBER per Charge and MerkmalID ranks rules by Artikelnummer, Artikelgruppe, Kto
            // and KtoGruppe descending, so row 1 is the rule chosen for that Merkmal.
            sql = "select " +
                    "  ca.charge, " +
                    "  [dbo].[dalnoViaAnalysenWertInToleranz]( " +
                    "        ca.IstwertOperator, am.[Type] " +
                    "        , ak.[ToleranzAbsolutMinNum] " +
                    "        , ak.[ToleranzAbsolutMaxNum] " +
                    "        , ca.[IstwertNum] " +
                    "        , ak.[SollwertNum] " +
                    "        , ak.[ToleranzAbsolutMinText] " +
                    "        , ak.[ToleranzAbsolutMaxText] " +
                    "        , ca.[IstwertText] " +
                    "        , ak.[SollwertText] " +
                    "        , ak.[ToleranzAbsolutMinDate] " +
                    "        , ak.[ToleranzAbsolutMaxDate] " +
                    "        , ca.[IstwertDate] " +
                    "        , ak.[SollwertDate]) as InToleranz, ak.KtoGruppe, ak.Kto, ak.Artikelgruppe, ak.Artikelnummer, ca.MerkmalID, " +
                    "        ROW_NUMBER() OVER(PARTITION BY ca.Charge, ca.MerkmalID ORDER BY ak.Artikelnummer desc" +
                    "                                     , ak.Artikelgruppe desc" +
                    "                                     , ak.Kto desc" +
                    "                                     , ak.KtoGruppe desc" +
                    "                                     , ca.MerkmalId) " +
                    "        AS LfdNrMerkmalId " +
                    "from abaArtikelAnalysenMerkmaleKto ak with(readuncommitted) " +
                    " inner join abaAnalysenMerkmale am with(readuncommitted) " +
                    "   on ak.Mandant = am.Mandant and ak.MerkmalID = am.MerkmalID " +
                    " inner join dalnoViaAnalysen ca with (readuncommitted) " +
                    "   on ak.Mandant = ca.Mandant and ak.MerkmalID = ca.MerkmalID " +
                    " where ak.Mandant = @Mandant " +
                    "  and case ak.Kto when '*' then @Konto else isnull(ak.Kto, @Konto) end = @Konto " +
                    "  and case ak.KtoGruppe when '*' then @KontoGruppe else isnull(ak.KtoGruppe, @KontoGruppe) end = @KontoGruppe " +
                    "  and case ak.Artikelnummer when '*' then @Artikel else isnull(ak.Artikelnummer, @Artikel) end = @Artikel " +
                    "  and case ak.Artikelgruppe when '*' then @Artikelgruppe else isnull(ak.Artikelgruppe, @Artikelgruppe) end = @Artikelgruppe " +
                    "  and ca.Artikelnummer = @Artikel " +
                    "  and ca.AuspraegungID = @AuspraegungId ";

            // The IN filter is added only when entries remain. If the input held only nulls, the
            // query returns every Charge of the article, but the final Where still returns an
            // empty array because it filters the empty list.
            if ((chargen?.Length ?? 0) > 0)
            {
                // Quotes are doubled as in SQL literals. Example: {"A1", "O'B"} gives the clause
                // and ca.Charge in ('A1', 'O''B').
                var chInStr = string.Join("', '", chargen.Select(c => c.Replace("'", "''")));
                sql += " and ca.Charge in ('" + chInStr + "')";
            }

            // The ORDER BY repeats the ranking order for readability of the rows; the grouping
            // below relies on LfdNrMerkmalId, not on row order.
            sql += " order by ca.Charge, ak.Artikelnummer desc " +
                   ", ak.Artikelgruppe desc" +
                   ", ak.Kto desc" +
                   ", ak.KtoGruppe desc " +
                   ", ca.MerkmalId";
            // Same values as for the probe query, so both statements see identical parameters.
            anaParam = new
            {
                Mandant = man.Id,
                AuspraegungId = auspraegungId,
                Chargen = chargen,
                Konto = konto ?? string.Empty,
                KontoGruppe = kontoGruppe ?? string.Empty,
                Artikel = artikel ?? string.Empty,
                Artikelgruppe = artikelgruppe ?? string.Empty
            };
            // Columns are mapped by name onto ChargeInToleranz, including InToleranz and
            // LfdNrMerkmalId.
            var chargenAnalysen = man.MainDevice.Query<ChargeInToleranz>(sql, anaParam, true);

            // Keeps only the top-ranked rule row per Charge and Merkmal, then groups those rows by
            // Charge.
            var merkmAlleChargen = chargenAnalysen.Where(i => i.LfdNrMerkmalId == 1).GroupBy(c => new { c.Charge });

            var chargenFilterList = new List<string>();

            foreach (var ch in merkmAlleChargen)
            {
                // A Charge is rejected as soon as one of its chosen Merkmal rows has InToleranz
                // false. Example: C1 with M1 true and M2 false is rejected; C2 with only true rows
                // stays.
                if (!ch.Any(g => g.InToleranz == false))
                {
                    continue;
                }

                chargenFilterList.Add(ch.Key.Charge);
            }

            chargen2Filter = chargenFilterList.ToArray();

            // Keeps input order and compares Charges as exact .NET strings.
            chargen = chargen.Where(c => !chargen2Filter.Contains(c)).ToArray();

            return chargen;
        }

        /// <summary>
        /// Removes from menge.Chargen every entry whose Charge is not in approvedChargen, or every
        /// entry when approvedChargen is null. It walks backwards so removals do not shift indices
        /// still to be visited, then recomputes MengeBasis from what remains. It mutates the passed
        /// item and returns the same instance.
        /// </summary>
        private static MengePositionItem FilterChargenAnalysenKtoApproved(MengePositionItem menge, string[] approvedChargen)
        {
            for (var i = menge.Chargen.Count - 1; i >= 0; i--)
            {
                if (approvedChargen != null && approvedChargen.Contains(menge.Chargen[i].Charge))
                {
                    continue;
                }

                menge.Chargen.Remove(menge.Chargen[i].Charge.ToLower());
            }

            // Example: Chargen A with Menge 5 and B with Menge 3, approved {A}: B is removed and
            // MengeBasis becomes 5.
            menge.MengeBasis = menge.Chargen.Sum(c => c.Menge);

            return menge;
        }

        /// <summary>
        /// Appends to the two caller-supplied lists the GetAbf and GetAbfLoaded reservations of
        /// every position on the Beleg. Positions qualify when they carry the same Artikelnummer
        /// and Auspraegung, or when their Stuecklistentyp is Continue. Both results are filtered
        /// again by article and Auspraegung, so Continue positions only add matching entries.
        /// </summary>
        private static void FillReservierungenFromBeleg(
                    Mandant man,
                    Beleg beleg,
                    ArtikelItem artItem,
                    int auspreagungId,
                    List<Items.Reservierung> resTotal,
                    List<Items.Reservierung> resLoadedTotal)
        {
            foreach (BelegPosition p in beleg.Positionen.Where(
                p => (p.Artikelnummer == artItem.Artikelnummer && p.AuspraegungsHandle == auspreagungId)
                     || p.Stuecklistentyp == Stuecklistentyp.Continue))
            {

                var resAbf = ReservierungDataAbf.GetAbf(man, p);

                resTotal.AddRange(resAbf.Where(r => r.Artikelnummer == artItem.Artikelnummer && r.AuspraegungId == auspreagungId));

                var resLoadedAbf = ReservierungDataAbf.GetAbfLoaded(man, p);

                resLoadedTotal.AddRange(resLoadedAbf.Where(r => r.Artikelnummer == artItem.Artikelnummer && r.AuspraegungId == auspreagungId));
            }
        }

        /// <summary>
        /// Only Artikel positions get info; any other type returns an empty list. The result is
        /// always a new list holding the entries whose release status allows VK or whose Charge is
        /// already reserved for this position.
        /// </summary>
        public static ReservierungenInfoList Get(Mandant man, BelegPosition belPos, bool filterKundenChargenAnalysen = false)
        {
            if (belPos.Positionstyp != Positionstyp.Artikel)
            {
                return new ReservierungenInfoList();
            }

            // The article is loaded on the real connection and transaction of MainDevice; its
            // Artikelgruppe is not used here, the position's own is passed to the analysis filter.
            var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, belPos.Artikelnummer, true);

            var auspraegungsHandle = belPos.AuspraegungsHandle;

            // True when the property 250209320 is false; the same flag goes to every stock read
            // and to GetLagerOrte.
            var ignoreLagerortenables = !man.PropertyManager.GetValue(250209320).ToBoolean();

            var lagerOrte = ReservierungData.GetLagerOrte(man, DispositionsTyp.Automatisch, ignoreLagerortenables);

            var wirkung = ReservierungDataAbf.GetWirkung(man, belPos);

            // GetAbf and GetAbfLoaded results are both kept: they feed the sync and the final
            // release filter, and only the loaded ones extend the Charge list.
            var reserved = ReservierungDataAbf.GetAbf(man, belPos);

            var reservedLoaded = ReservierungDataAbf.GetAbfLoaded(man, belPos);

            // The Int16 setting picks the stock source: Versandeinheiten readers, or the
            // Lagerbestand readers for any other value.
            var herkunft = (ReservierungDatenherkunftBestand)man.PropertyManager.GetValue(250209339).ToInt16();

            // Example: ChargenPflicht 3 is Charge-bound in any herkunft; 1 is Charge-bound only
            // with Versandeinheiten; 0 never is.
            var chargenPflicht = belPos.ChargenPflicht == ChargenpflichtPflicht
                                    || (herkunft == ReservierungDatenherkunftBestand.Versandeinheiten && belPos.ChargenPflicht != ChargenpflichtNein);

            List<MengePositionItem> artMeng;

            // Charge-bound positions with a wirkung below Positiv only see stock of Charges
            // already reserved on the Auftrag position. Every other case reads full stock and adds
            // expected EK and PPS quantities for the position's Liefertermin.
            if (chargenPflicht
                && wirkung < ReservierungWirkung.Positiv)
            {
                // Hier werden nur die Chargen geholt, die in AuftragId reserviert sind
                var auftrVPhId = belPos.VorgangspositionsHandle == 0 ? belPos.VorgangspositionsHandleNew : belPos.VorgangspositionsHandle;
                // Lists automatic reservations by Auftrag position handle only, with zero for the
                // other filters; their Charges restrict the stock read.
                var auftragReserviert = ReservierungData.GetList(man, DispositionsTyp.Automatisch, 0, 0, 0, auftrVPhId);

                artMeng =
                    herkunft == ReservierungDatenherkunftBestand.Versandeinheiten
                        ? LagerbestandData.GetVersandeinheitenChargeBestand(man, artItem, auspraegungsHandle, auftragReserviert.Select(r => r.Charge).ToArray(), null, lagerOrte, ignoreLagerortenables)
                        : LagerbestandData.GetChargeBestand(man, artItem, auspraegungsHandle, auftragReserviert.Select(r => r.Charge).ToArray(), null, lagerOrte, ignoreLagerortenables);
            }
            else
            {
                artMeng =
                    herkunft == ReservierungDatenherkunftBestand.Versandeinheiten
                        ? LagerbestandData.GetVersandeinheitenBestand(man, artItem, auspraegungsHandle, null, lagerOrte, ignoreLagerortenables)
                        : LagerbestandData.GetLagerBestand(man, artItem, belPos.AuspraegungsHandle, null, lagerOrte, ignoreLagerortenables);

                // Für zukünftig eingehende Chargen müssen auch die EK evtl offene Raten einbezogen werden.

                artMeng.AddRange(ZukunftigerLagerBestandData.GetExpectedChargenEk(man, artItem, auspraegungsHandle, belPos.Liefertermin));

                // PPS quantities are appended after EK quantities, so both count as candidate
                // Charges below.
                artMeng.AddRange(ZukunftigerLagerBestandData.GetExpectedChargenPps(man, artItem, auspraegungsHandle, belPos.Liefertermin));
            }


            // artMengLos stays null without storage places; otherwise it is a one-element array
            // holding 0, passed on unchanged to ReservierungInfoData.
            short[] artMengLos = null;

            if (lagerOrte != null && lagerOrte.Any())
            {
                artMengLos = new short[1];
            }

            if (chargenPflicht)
            {
                // This first list also holds Charges with zero quantity; it only serves as input
                // for the analysis filter.
                var chargen = artMeng
                    .SelectMany(x => x.Chargen)
                    .Select(c => c.Charge)
                    .Distinct()
                    .ToList();

                // The analysis filter runs only on request and for a wirkung of at least Negativ,
                // using the account and Kontogruppe of the parent Beleg.
                if (filterKundenChargenAnalysen && wirkung >= ReservierungWirkung.Negativ)
                {
                    var chChargen = GetChargenAnalysenKtoApproved(man, belPos.Artikelnummer,
                                                                    belPos.AuspraegungsHandle,
                                                                    belPos.Artikelgruppe,
                                                                    chargen.ToArray(),
                                                                    belPos.Parent.A0Konto,
                                                                    belPos.Parent.Kontogruppe
                                                                    );

                    // Each stock item loses its unapproved Charges in place and gets its
                    // MengeBasis recomputed.
                    foreach (var chg in artMeng)
                    {
                        FilterChargenAnalysenKtoApproved(chg, chChargen);
                    }
                }

                // The list is rebuilt after filtering with only positive quantities. Charges of
                // the position's loaded reservations for the same article are then appended, so
                // reserved Charges stay visible even with no stock or after the analysis filter.
                chargen = artMeng
                    .SelectMany(x => x.Chargen.Where(c => c.Menge > 0.0M))
                    .Select(c => c.Charge)
                    .Distinct()
                    .ToList();

                chargen.AddRange(reservedLoaded
                                    .Where(x => x.Artikelnummer == artItem.Artikelnummer && x.AuspraegungId == belPos.AuspraegungsHandle)
                                    .Select(x => x.Charge).ToList());

                // The VorgangspositionsHandle is passed only for a Negativ wirkung, otherwise 0.
                var resInfo = ReservierungInfoData.GetReservierungInfo(
                                man,
                                artItem,
                                auspraegungsHandle,
                                artMeng,
                                chargen.Distinct().ToArray(),
                                artMengLos,
                                wirkung == ReservierungWirkung.Negativ ? belPos.VorgangspositionsHandle : 0);

                // The VE info is computed from the entries just built and appended to the same
                // list, using the Beleg and position handles.
                resInfo.AddRange(ReservierungInfoData.GetReservierungInfoVEs(
                                            man,
                                            artItem,
                                            auspraegungsHandle,
                                            resInfo,
                                            chargen.Distinct().ToArray(),
                                            artMengLos,
                                            belPos.Parent.Handle,
                                            belPos.Handle));

                var resBeleg = belPos.Parent;

                var resTotal = new List<Items.Reservierung>();
                var resLoadedTotal = new List<Items.Reservierung>();

                // Reservations of the whole Beleg are collected so the sync sees other positions
                // of the same article as well.
                ReservierungInfoDataAbf.FillReservierungenFromBeleg(man, resBeleg, artItem, auspraegungsHandle, resTotal, resLoadedTotal);

                // The sync must run before the per-entry settings and the release filter, which
                // act on its result.
                ReservierungInfoData.SynchWithExistingReservierung(wirkung, resInfo, reserved, reservedLoaded, resTotal, resLoadedTotal);

                // Each entry gets the article's base decimal places and a BestandNichtFreigegeben
                // of zero.
                resInfo.ForEach(p =>
                                    {
                                        p.MengeNks = artItem.DezimalstellenBasis.ToInt32();
                                        p.BestandNichtFreigegeben = 0;
                                    });

                var resInfo2 = new ReservierungenInfoList();
                // Example: an entry whose release status blocks VK survives when its Charge
                // appears among the position's reserved or loaded reservations.
                resInfo2.AddRange(resInfo.Where(
                                        r => ReservierungValidator.FresigabeStatusAllowedVk(man, r)
                                             || reservedLoaded.Select(x => x.Charge).Contains(r.Charge)
                                             || reserved.Select(x => x.Charge).Contains(r.Charge)));

                return resInfo2;
            }

            // Non-Charge path: a different overload that always receives the
            // VorgangspositionsHandle, whatever the wirkung.
            var resInfoNonBatch = ReservierungInfoData.GetReservierungInfo(man, artItem, belPos.AuspraegungsHandle, belPos.VorgangspositionsHandle, artMeng, artMengLos);

            var resBeleg2 = belPos.Parent;

            var resTotal3 = new List<Items.Reservierung>();

            var resLoadedTotal3 = new List<Items.Reservierung>();

            ReservierungInfoDataAbf.FillReservierungenFromBeleg(man, resBeleg2, artItem, auspraegungsHandle, resTotal3, resLoadedTotal3);

            ReservierungInfoData.SynchWithExistingReservierung(wirkung, resInfoNonBatch, reserved, reservedLoaded, resTotal3, resLoadedTotal3);

            resInfoNonBatch.ForEach(p =>
                {
                    p.MengeNks = artItem.DezimalstellenBasis.ToInt32();


                    p.BestandNichtFreigegeben = 0;
                });

            var resInfoNonBatch2 = new ReservierungenInfoList();
            // Same release filter as the Charge path, matched by Charge against both reservation
            // lists.
            resInfoNonBatch2.AddRange(resInfoNonBatch.Where(
                                    r => ReservierungValidator.FresigabeStatusAllowedVk(man, r)
                                         || reservedLoaded.Select(x => x.Charge).Contains(r.Charge)
                                         || reserved.Select(x => x.Charge).Contains(r.Charge)));

            return resInfoNonBatch2;
        }

        /// <summary>
        /// Component variant with these differences from the position overload: wirkung comes from
        /// the parent position, and Charge binding depends only on ChargenpflichtPflicht. The
        /// analysis filter ignores wirkung. Reserved rather than loaded Charges are added, no VE
        /// info is built, and the release filter applies only to a Positiv wirkung, with no
        /// exception for reserved Charges.
        /// </summary>
        public static ReservierungenInfoList Get(Mandant man, BelegStueckliste stck, bool filterKundenChargenAnalysen = false)
        {
            var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, stck.Artikelnummer, true);

            var auspraegungsHandle = stck.AuspraegungsHandle;

            var ignoreLagerortenables = !man.PropertyManager.GetValue(250209320).ToBoolean();

            var lagerOrte = ReservierungData.GetLagerOrte(man, DispositionsTyp.Automatisch, ignoreLagerortenables);

            var wirkung = ReservierungDataAbf.GetWirkung(man, stck.Parent);

            var herkunft = (ReservierungDatenherkunftBestand)man.PropertyManager.GetValue(250209339).ToInt16();

            List<MengePositionItem> artMeng;

            if (stck.ChargenPflicht == ChargenpflichtPflicht
                && wirkung < ReservierungWirkung.Positiv)
            {
                // Reserved Charges are looked up by the component's HandleReferenz together with
                // the parent's VorgangspositionsHandle.
                var auftragsReserviert = ReservierungData.GetList(man, DispositionsTyp.Automatisch, 0, 0, stck.HandleReferenz, stck.Parent.VorgangspositionsHandle);

                artMeng =
                    herkunft == ReservierungDatenherkunftBestand.Versandeinheiten
                        ? LagerbestandData.GetVersandeinheitenChargeBestand(man, artItem, auspraegungsHandle, auftragsReserviert.Select(r => r.Charge).ToArray(), null, lagerOrte, ignoreLagerortenables)
                        : LagerbestandData.GetChargeBestand(man, artItem, auspraegungsHandle, auftragsReserviert.Select(r => r.Charge).ToArray(), null, lagerOrte, ignoreLagerortenables);
            }
            else
            {
                artMeng =
                    herkunft == ReservierungDatenherkunftBestand.Versandeinheiten
                        ? LagerbestandData.GetVersandeinheitenBestand(man, artItem, stck.AuspraegungsHandle, null, lagerOrte, ignoreLagerortenables)
                        : LagerbestandData.GetLagerBestand(man, artItem, stck.AuspraegungsHandle, null, lagerOrte, ignoreLagerortenables);

                // Für zukünftig eingehende Chargen müssen auch die EK raten einbezogen werden.

                artMeng.AddRange(ZukunftigerLagerBestandData.GetExpectedChargenEk(man, artItem, auspraegungsHandle, stck.Parent.Liefertermin));

                // Expected EK and PPS quantities use the Liefertermin of the parent position.
                artMeng.AddRange(ZukunftigerLagerBestandData.GetExpectedChargenPps(man, artItem, auspraegungsHandle, stck.Parent.Liefertermin));
            }

            var reserved = ReservierungDataAbf.GetAbf(man, stck);
            var reservedLoaded = ReservierungDataAbf.GetAbfLoaded(man, stck);

            short[] artMengLos = null;

            if (lagerOrte != null && lagerOrte.Any())
            {
                artMengLos = new short[1];
            }

            if (stck.ChargenPflicht == ChargenpflichtPflicht)
            {
                var chargen = artMeng
                    .SelectMany(x => x.Chargen)
                    .Select(c => c.Charge)
                    .Distinct()
                    .ToList();

                // Unlike the position overload, no wirkung check gates the analysis filter; the
                // account comes from the Beleg above the parent position.
                if (filterKundenChargenAnalysen)
                {
                    var chChargen = GetChargenAnalysenKtoApproved(man,
                                                                    artItem.Artikelnummer,
                                                                    auspraegungsHandle,
                                                                    artItem.Artikelgruppe,
                                                                    chargen.ToArray(),
                                                                    stck.Parent.Parent.A0Konto,
                                                                    stck.Parent.Parent.Kontogruppe
                                                                    );

                    foreach (var chg in artMeng)
                    {
                        FilterChargenAnalysenKtoApproved(chg, chChargen);
                    }
                }

                chargen = artMeng.SelectMany(x => x.Chargen.Where(c => c.Menge > 0.0M)).Select(c => c.Charge).Distinct().ToList();

                // All reserved Charges are appended without an article or Auspraegung check.
                chargen.AddRange(reserved.Select(x => x.Charge).ToList());

                // No position handle is passed for the component case.
                var resInfo = ReservierungInfoData.GetReservierungInfo(
                                man,
                                artItem,
                                stck.AuspraegungsHandle,
                                artMeng,
                                chargen.Distinct().ToArray(),
                                artMengLos,
                                null);

                // The Beleg above the parent position is scanned for reservations of the same
                // article.
                var resBeleg = stck.Parent.Parent;

                var resTotal = new List<Items.Reservierung>();
                var resLoadedTotal = new List<Items.Reservierung>();

                ReservierungInfoDataAbf.FillReservierungenFromBeleg(man, resBeleg, artItem, auspraegungsHandle, resTotal, resLoadedTotal);

                ReservierungInfoData.SynchWithExistingReservierung(wirkung, resInfo, reserved, reservedLoaded, resTotal, resLoadedTotal);

                resInfo.ForEach(p =>
                                    {
                                        p.MengeNks = artItem.DezimalstellenBasis.ToInt32();
                                        p.BestandNichtFreigegeben = 0;
                                    });

                // Any wirkung other than Positiv returns every entry unfiltered.
                if (wirkung != ReservierungWirkung.Positiv)
                {
                    return resInfo;
                }

                var resInfo2 = new ReservierungenInfoList();
                resInfo2.AddRange(resInfo.Where(r => ReservierungValidator.FresigabeStatusAllowedVk(man, r)));

                return resInfo2;
            }

            // The parent position's VorgangspositionsHandle is passed for the non-Charge component
            // case.
            var resInfoNonBatch = ReservierungInfoData.GetReservierungInfo(man, artItem, stck.AuspraegungsHandle, stck.Parent.VorgangspositionsHandle, artMeng, artMengLos);

            var resBeleg2 = stck.Parent.Parent;

            var resTotal3 = new List<Items.Reservierung>();

            var resLoadedTotal3 = new List<Items.Reservierung>();

            ReservierungInfoDataAbf.FillReservierungenFromBeleg(man, resBeleg2, artItem, auspraegungsHandle, resTotal3, resLoadedTotal3);

            ReservierungInfoData.SynchWithExistingReservierung(wirkung, resInfoNonBatch, reserved, reservedLoaded, resTotal3, resLoadedTotal3);

            resInfoNonBatch.ForEach(p =>
                {
                    p.MengeNks = artItem.DezimalstellenBasis.ToInt32();
                    p.BestandNichtFreigegeben = 0;
                });

            // Same rule as the Charge path: only a Positiv wirkung applies the release filter.
            if (wirkung != ReservierungWirkung.Positiv)
            {
                return resInfoNonBatch;
            }

            var resInfoNonBatch2 = new ReservierungenInfoList();
            resInfoNonBatch2.AddRange(resInfoNonBatch.Where(r => ReservierungValidator.FresigabeStatusAllowedVk(man, r)));
            return resInfoNonBatch2;
        }

        /// <summary>
        /// Stores the edited info list for the component, then overlays every entry with Reserve
        /// above zero onto the loaded reservations after ResetMenge and writes the whole set back.
        /// A loaded reservation without a matching entry is written with its reset quantity.
        /// </summary>
        public static void Set(Mandant man, BelegStueckliste stck, ReservierungenInfoList resInfo)
        {
            var wirkung = ReservierungDataAbf.GetWirkung(man, stck.Parent);

            var tmp = Get(man, stck.Parent);

            // The info list is stored on the component before the reservations are rebuilt.
            ReservierungsFunctions.SetReservierungenInfoAbf(stck, resInfo);

            var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, stck.Artikelnummer, true);

            // Edits go to the result of Clone; ResetMenge is applied before any entry is overlaid.
            var reserved = ReservierungDataAbf.GetAbfLoaded(man, stck).Clone();

            reserved.ResetMenge();

            foreach (var resInfoItem in resInfo.Where(r => r.Reserve > 0))
            {
                // Matches by Charge, article and Auspraegung among non-temporary reservations;
                // SingleOrDefault throws if two of them match.
                var res = reserved.SingleOrDefault(r => r.Charge == resInfoItem.Charge && r.Artikelnummer == stck.Artikelnummer && r.AuspraegungId == stck.AuspraegungsHandle && !r.IstTemporaer);

                if (res == null)
                {
                    res = new Items.Reservierung(man)
                    {
                        Artikelnummer = stck.Artikelnummer,
                        AuspraegungId = stck.AuspraegungsHandle,
                        Charge = resInfoItem.Charge,
                        ReservierungWirkung = wirkung,
                        StatusDatum = DateTime.Now,
                        Ablaufdatum = resInfoItem.Expires
                    };

                    // A new reservation is tied to the parent position's Handle, or to HandleNew
                    // while Handle is not above zero.
                    res.BelPosStId = (stck.Parent.Handle > 0 ? stck.Parent.Handle : stck.Parent.HandleNew);

                    reserved.Add(res);
                }

                res.MengeLager = resInfoItem.Reserve;

                // MengeBasis is derived from the Lager quantity through the article's
                // MengenCalculator.
                res.MengeBasis = new MengenCalculator(artItem).GetMengeBasis(resInfoItem.Reserve, ArtikelMengenart.Lager, false);
                res.PlatzID = resInfoItem.PlatzID;
                res.ReservierungsId = resInfoItem.ReservierungsId;
                res.ErfassungsKey = resInfoItem.ErfassungsKey;
                res.IstTemporaer = resInfoItem.IstTemporaer;
                res.IstGeloescht = resInfoItem.Reserve <= 0;
                res.Ablaufdatum = resInfoItem.Expires;
            }

            ReservierungDataAbf.SetAbf(man, stck, reserved);
        }

        /// <summary>
        /// Position variant of Set with three differences. Temporary entries pass even with zero
        /// Reserve. A match is sought first by ReservierungsId and then by Charge. User-defined
        /// fields are copied onto the reservation.
        /// </summary>
        public static void Set(Mandant man, BelegPosition belPos, ReservierungenInfoList resInfoList)
        {
            var wirkung = ReservierungDataAbf.GetWirkung(man, belPos);

            ReservierungsFunctions.SetReservierungenInfoAbf(belPos, resInfoList);

            var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, belPos.Artikelnummer, true);

            // As in the component variant, the loaded reservations are cloned and reset before the
            // overlay.
            var reserved = ReservierungDataAbf.GetAbfLoaded(man, belPos).Clone();

            reserved.ResetMenge();

            // A temporary entry with Reserve 0 is processed and ends up marked IstGeloescht.
            foreach (var resInfo in resInfoList.Where(r => r.Reserve > 0 || r.IstTemporaer))
            {
                // ReservierungsId is tried first; the Charge, article and Auspraegung match is
                // only the fallback, and either SingleOrDefault throws on more than one hit.
                var res = reserved.SingleOrDefault(r => r.ReservierungsId == resInfo.ReservierungsId && !r.IstTemporaer);

                if (res == null)
                {
                    res = reserved.SingleOrDefault(r => r.Charge == resInfo.Charge && r.Artikelnummer == belPos.Artikelnummer && r.AuspraegungId == belPos.AuspraegungsHandle && !r.IstTemporaer);

                }

                if (res == null)
                {
                    res = new Items.Reservierung(man)
                    {
                        Artikelnummer = belPos.Artikelnummer,
                        AuspraegungId = belPos.AuspraegungsHandle,
                        Charge = resInfo.Charge,
                        ReservierungWirkung = wirkung,
                        StatusDatum = DateTime.Now,
                        Ablaufdatum = resInfo.Expires,
                        PlatzID = resInfo.PlatzID
                    };

                    reserved.Add(res);
                }

                resInfo.UserDefinedFields.ToList().ForEach(u =>
                    {
                        // Every field name of the entry must exist on the reservation, compared
                        // lower-cased, because FirstOrDefault returning null would throw on the
                        // Value assignment.
                        res.UserDefinedFields.FirstOrDefault(p => p.Field.ToLower() == u.Field.ToLower()).Value = u.Value;
                    });

                res.MengeLager = resInfo.Reserve;

                res.MengeBasis = new MengenCalculator(artItem).GetMengeBasis(resInfo.Reserve, ArtikelMengenart.Lager, false);
                res.PlatzID = resInfo.PlatzID;
                res.ReservierungsId = resInfo.ReservierungsId;
                res.ErfassungsKey = resInfo.ErfassungsKey;
                res.IstTemporaer = resInfo.IstTemporaer;
                // True only for entries that passed the loop filter as temporary with Reserve of
                // zero or less.
                res.IstGeloescht = resInfo.Reserve <= 0;
                res.Ablaufdatum = resInfo.Expires;
            }

            ReservierungDataAbf.SetAbf(man, belPos, reserved);
        }

        /// <summary>
        /// Only a Beleg with a Negativ wirkung gets reservations from its Charge entries; any other
        /// wirkung leaves it untouched.
        /// </summary>
        public static void FillFromIsBeleg(Mandant man, Beleg beleg)
        {
            var res = ReservierungDataAbf.GetWirkung(man, beleg);

            if (res != ReservierungWirkung.Negativ)
            {
                return;
            }

            foreach (BelegPosition p in beleg.Positionen)
            {
                FillFromIsPos(man, p);
            }
        }

        /// <summary>
        /// Positions with a Stuecklistentyp above Continue are handled through their components.
        /// Other positions get their reservations updated or added from the current Lagerplatz
        /// entries, capped by what remains reserved in the info list.
        /// </summary>
        private static void FillFromIsPos(Mandant man, BelegPosition belPos)
        {
            if (belPos.Stuecklistentyp > Stuecklistentyp.Continue)
            {
                FillFromIsStcklisten(man, belPos.Stueckliste);
            }
            else
            {
                var resList = new ReservierungenList();

                // The empty list is replaced; a null result means nothing is written for this
                // position.
                resList = ReservierungsFunctions.GetReservierungenAbf(belPos, false);

                if (resList == null)
                {
                    return;
                }

                // Get runs without the analysis filter, and an empty info list leaves the position
                // unchanged.
                var resInfoList = ReservierungInfoDataAbf.Get(man, belPos);

                if (resInfoList.Count == 0)
                {
                    return;
                }

                var chgEintrColl = belPos.Lagerplatz.ChargenFlat();
                var mengCalc = belPos.GetMengenCalculator();
                // A single reservation covers the whole position when it is not Charge-bound or
                // has no Charge entries on its Lagerplatz yet; only the first info entry is used.
                if (belPos.ChargenPflicht != ChargenpflichtPflicht || chgEintrColl.Count == 0)
                {
                    var resInfo = resInfoList[0];

                    var resMengeBasis = mengCalc.GetMenge(belPos.MengeBasis, ArtikelMengenart.Lager, false);
                    // Example: MengeBasis converts to 10 in Lager units, Reserved 8,
                    // ReservationUsed 3: the reservation gets 5.
                    var resMengeLagerME = resMengeBasis > (resInfo.Reserved - resInfo.ReservationUsed)
                                            ? (resInfo.Reserved - resInfo.ReservationUsed)
                                            : resMengeBasis;

                    var res = new Items.Reservierung(man);

                    // Looks for a reservation of this position by BelPosId and updates the first
                    // hit; otherwise it adds a new one without a Charge.
                    if (!resList.Any(p => p.BelPosId == belPos.Handle))
                    {
                        res = new Items.Reservierung(man)
                        {
                            Artikelnummer = belPos.Artikelnummer,
                            AuspraegungId = belPos.AuspraegungsHandle,
                            ReservierungWirkung = ReservierungWirkung.Negativ,
                            MengeBasis = mengCalc.GetMengeBasis(resMengeLagerME, ArtikelMengenart.Lager, false),
                            MengeLager = resMengeLagerME,
                            StatusDatum = DateTime.Now,
                            Ablaufdatum = resInfo.Expires
                        };

                        resList.Add(res);
                    }
                    else
                    {
                        res = resList.FirstOrDefault(p => p.BelPosId == belPos.Handle);

                        res.MengeBasis = mengCalc.GetMengeBasis(resMengeLagerME, ArtikelMengenart.Lager, false);
                        res.MengeLager = resMengeLagerME;
                        res.StatusDatum = DateTime.Now;
                        res.Ablaufdatum = resInfo.Expires;
                    }
                }
                else
                {
                    foreach (var chId in chgEintrColl)
                    {
                        // Charges are compared lower-cased and null-tolerant; only the first info
                        // entry with Reserved above ReservationUsed counts, so Charges without
                        // remaining reserve are skipped.
                        var resInfo = resInfoList.FirstOrDefault(r => r.Charge?.ToLower() == chId.Charge?.ToLower() && r.Reserved > r.ReservationUsed);

                        if (resInfo == null)
                        {
                            continue;
                        }

                        // Example: Charge entry Menge 4, remaining reserve 6: 4 is used. Here
                        // myMenge becomes MengeBasis and GetMenge derives MengeLager from it.
                        var myMenge = chId.Menge > (resInfo.Reserved - resInfo.ReservationUsed)
                                            ? (resInfo.Reserved - resInfo.ReservationUsed)
                                            : chId.Menge;

                        var res = new Items.Reservierung(man);

                        // The existing reservation is matched by BelPosId and exact Charge text,
                        // while the info lookup above ignores case.
                        if (!resList.Any(p => p.BelPosId == belPos.Handle && p.Charge == chId.Charge))
                        {
                            res = new Items.Reservierung(man)
                            {
                                Artikelnummer = belPos.Artikelnummer,
                                AuspraegungId = belPos.AuspraegungsHandle,
                                ReservierungWirkung = ReservierungWirkung.Negativ,
                                Charge = resInfo.Charge,
                                MengeBasis = myMenge,
                                MengeLager =
                                    mengCalc.GetMenge(myMenge, ArtikelMengenart.Lager, false),
                                StatusDatum = DateTime.Now,
                                Ablaufdatum = resInfo.Expires
                            };

                            resList.Add(res);
                        }
                        else
                        {
                            res = resList.FirstOrDefault(p => p.BelPosId == belPos.Handle && p.Charge == chId.Charge);

                            res.MengeBasis = myMenge;
                            res.MengeLager = mengCalc.GetMenge(myMenge, ArtikelMengenart.Lager, false);
                            res.StatusDatum = DateTime.Now;
                            res.Ablaufdatum = resInfo.Expires;
                        }
                    }
                }

                // The list is written back with any entries it already held, updated or not.
                ReservierungDataAbf.SetAbf(man, belPos, resList);
            }
        }

        /// <summary>
        /// Recurses into nested BOMs. Unlike the line version, it always builds a fresh list, and
        /// an empty info list skips that component.
        /// </summary>
        private static void FillFromIsStcklisten(Mandant man, BelegStuecklisteCollection stckn)
        {
            foreach (var stck in stckn)
            {
                if (stck.Stuecklistentyp > Stuecklistentyp.Continue)
                {
                    FillFromIsStcklisten(man, stck.Stuecklisten);
                }
                else
                {
                    var resList = new ReservierungenList();
                    var resInfoList = ReservierungInfoDataAbf.Get(man, stck);

                    if (resInfoList.Count == 0)
                    {
                        continue;
                    }

                    var chgEintrColl = stck.Lagerplatz.ChargenFlat();
                    // Only the number of Charge entries decides the branch here; ChargenPflicht is
                    // not checked.
                    if (chgEintrColl.Count == 0)
                    {
                        var resInfo = resInfoList[0];

                        // Transform with true turns the component's MengeBasis into Lager units;
                        // with false, as used below, it turns a Lager quantity back into base
                        // units. Both use UmrechnungsfaktorLagerME and MengeLagerNks.
                        var resMengeLagerME = ArtikelMengen.Transform(stck.MengeBasis, stck.UmrechnungsfaktorLagerME, true, stck.MengeLagerNks, 0);
                        // Example: 12 Lager units with Reserved 10 and ReservationUsed 4 are
                        // capped to 6.
                        resMengeLagerME = resMengeLagerME > (resInfo.Reserved - resInfo.ReservationUsed)
                                            ? (resInfo.Reserved - resInfo.ReservationUsed)
                                            : resMengeLagerME;

                        var res = new Items.Reservierung(man)
                        {
                            Artikelnummer = stck.Artikelnummer,
                            AuspraegungId = stck.AuspraegungsHandle,
                            ReservierungWirkung = ReservierungWirkung.Negativ,
                            MengeBasis = ArtikelMengen.Transform(resMengeLagerME, stck.UmrechnungsfaktorLagerME, false, stck.MengeLagerNks, 0),
                            MengeLager = resMengeLagerME,
                            StatusDatum = DateTime.Now,
                            Ablaufdatum = resInfo.Expires
                        };

                        resList.Add(res);
                    }
                    else
                    {
                        foreach (var chId in chgEintrColl)
                        {
                            // Same lookup as for positions: case-insensitive Charge match, first
                            // entry with reserve left.
                            var resInfo = resInfoList.FirstOrDefault(r => r.Charge?.ToLower() == chId.Charge?.ToLower() && r.Reserved > r.ReservationUsed);

                            if (resInfo == null)
                            {
                                continue;
                            }

                            var myMenge = chId.Menge > (resInfo.Reserved - resInfo.ReservationUsed)
                                                ? (resInfo.Reserved - resInfo.ReservationUsed)
                                                : chId.Menge;

                            // Every Charge entry with remaining reserve gets a new reservation; no
                            // existing one is searched for.
                            var res = new Items.Reservierung(man)
                            {
                                Artikelnummer = stck.Artikelnummer,
                                AuspraegungId = stck.AuspraegungsHandle,
                                ReservierungWirkung = ReservierungWirkung.Negativ,
                                Charge = resInfo.Charge,
                                MengeBasis = myMenge,
                                MengeLager = ArtikelMengen.Transform(myMenge, stck.UmrechnungsfaktorLagerME, false, stck.MengeLagerNks, 0),
                                StatusDatum = DateTime.Now,
                                Ablaufdatum = resInfo.Expires
                            };

                            resList.Add(res);
                        }
                    }

                    // Only the freshly built list is written for this component.
                    ReservierungDataAbf.SetAbf(man, stck, resList);
                }
            }
        }
    }
}
