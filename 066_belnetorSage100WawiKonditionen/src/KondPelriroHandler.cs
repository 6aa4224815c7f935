/*
 * Posts and reverses financial-accounting entries for sales-document conditions of type
 * RechnungsUnwirksam, and reads a tax rate. The document-level entry point hands the document's
 * own conditions to the Beleg overload, then the matching conditions of each article position to
 * the position overload. Each overload builds one booking, saves it and stores the returned
 * transaction number (Tan) on the condition through KonditionenVKData.UpdateTransactionTan. The
 * deletion methods read those Tans back, delete each transaction and reset the Tan to 0. The
 * posting and deletion methods clear man.ApplicationStateInfo before engine calls, use its summary
 * as the exception message, and log and rethrow every exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Data;
using belnetor.Sage100.Wawi.Konditionen.Entities;
using belnetor.Sage100.Wawi.Konditionen.Extensions;
using CommandType = System.Data.CommandType;

namespace belnetor.Sage100.Wawi.Konditionen
{
    public class KondPelriroHandler
    {
        /// <summary>
        /// Reads the rate for the given tax code from the client's tax table, only from the row
        /// with Land '*'. The value is read as short and then widened to decimal.
        /// </summary>
        public static decimal GetSteuerSatz(Renlarex.OfficeLine.Engine.Mandant man, short steuercode)
        {
            const string sql = "select Steuersatz from ELBELORSteuertabelle WITH(Readuncommitted) where Mandant = @manId and Land = '*' and Steuercode = @steuercode";
            var ret = man.MainDevice.ExecuteScalar<short>(sql, new {manId = man.Id, steuercode = steuercode});
            return (decimal) ret;
        }

        /// <summary>
        /// Finds the sales document whose FibuTan equals tan. A result of 0 or less means no
        /// document was found, and the method then does nothing.
        /// </summary>
        public static void DeletePelriroBuchungenTan(Renlarex.OfficeLine.Engine.Mandant man, int tan)
        {
            const string sql = "select BelId from KHKVKBelege with (readuncommitted) where Mandant = @manId and FibuTan = @tan";

            var belid = man.MainDevice.ExecuteScalar<int>(sql, new {manId = man.Id, tan = tan});
            if (belid <= 0)
                return;
            
            DeletePelriroBuchungen(man,belid);
        }


        /// <summary>
        /// Undoes every posting made for the conditions of one document, one transaction at a time.
        /// </summary>
        public static void DeletePelriroBuchungen(Renlarex.OfficeLine.Engine.Mandant man, int belId)
        {
            try
            {
                var abfList = KonditionenVKData.GetPositionsKonditionen(man, belId);
                // Only RechnungsUnwirksam conditions with a positive Tan have a posting, so the
                // others are skipped.
                var pelriroAbfList = from k in abfList where k.KonditionTyp == Constants.KonditionTyp.RechnungsUnwirksam && k.Tan > 0 select k;

                foreach (var kond in pelriroAbfList)
                {
                    var pelriro = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion(man);
                    // Clearing first means any error read below comes only from this IsDeletable
                    // call.
                    man.ApplicationStateInfo.Clear();
                    if (!pelriro.IsDeletable(kond.Tan.Value))
                    {
                        if (man.ApplicationStateInfo.Errors.Any(e => e.Number == 1201))  // Buchung nicht gespeichert
                        {
                            // The engine reports that the booking was never saved, so there is
                            // nothing to delete. The stale Tan is cleared and persisted, and the
                            // loop moves on.
                            kond.Tan = 0;
                            KonditionenVKData.UpdateTransactionTan(man, kond);
                            continue;
                        }
                        // Any other refusal aborts the loop. Conditions already handled keep their
                        // reset Tan.
                        throw new Renlarex.OfficeLine.Shared.OfficeLineException(man.ApplicationStateInfo.GetDescriptionSummary());
                    }

                    if (!pelriro.Delete(kond.Tan.Value))
                        throw new Renlarex.OfficeLine.Shared.OfficeLineException(man.ApplicationStateInfo.GetDescriptionSummary());

                    // Resetting and persisting the Tan means a repeated run skips this condition.
                    kond.Tan = 0;
                    KonditionenVKData.UpdateTransactionTan(man, kond);
                }

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        public static void UebergabePelriroKonditionen(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            try
            {
                // Document-level conditions go to the Beleg overload. It throws unless
                // RueckstellungKonto is "debitor", so a condition with another account stops the
                // whole transfer.
                var abfList = beleg.GetKonditionen();
                foreach (var kond in abfList)
                    UebergabePelriroKonditionen(man, kond, beleg);

                var wirkung = beleg.Belegart.StatistikUmsatzWirkung;

                // Rechnungsunwirksame Belegpostenkonditionen
                foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel || p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.VerkaufspreisTeamPositionen))
                {
                    var posKondList = KonditionenManager.GetKonditionen(man, pos).Where(k => k.KonditionTyp == Constants.KonditionTyp.RechnungsUnwirksam);
                    foreach (var kond in posKondList)
                    {

                        UebergabePelriroKonditionen(man,kond,pos);
                    }
                }

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Posts one condition of a position as a Transaktion: the revenue-reduction account is
        /// debited and the provision account is credited. A cost booking and an open item are
        /// attached.
        /// </summary>
        public static void UebergabePelriroKonditionen(Renlarex.OfficeLine.Engine.Mandant man, KonditionAbfItem kond, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition pos)
        {
            try
            {
                // Conditions of any other type return without posting.
                if (kond.KonditionTyp != Constants.KonditionTyp.RechnungsUnwirksam)
                    return;

                // The condition amount is first computed from the position's total prices, in
                // internal and EW currency. Only then is it checked.
                kond.Calculate(pos.GesamtpreisIntern, pos.GesamtpreisInternEW);
                if (kond.Betrag.GetValueOrDefault() == 0)
                    return;      // Ohne Betrag kann die Ressource keine Konditionen berechnen.

                // StatistikUmsatzWirkung scales every amount. For example, a factor of -1 turns a
                // 50.00 condition into a -50.00 booking.
                var wirkung = pos.Parent.Belegart.StatistikUmsatzWirkung;
                Renlarex.OfficeLine.Pelriro.Buchungsautomat.Sitzung sitzung = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Sitzung(man);
                Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion trans = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion(man);
                // The session is requested for the document's period under the name "Konditionen",
                // with today's date and the current user.
                int sitzungsHandle = sitzung.GetCurrentHandle(pos.Parent.Periode, "Konditionen", DateTime.Today, 1, 0, man.Benutzer.Name, true, false);

                trans.AddNew();
                trans.Buchung.Journal = 1;
                trans.Buchung.Periode = pos.Parent.Periode;
                trans.Buchung.SitzungsHandle = sitzungsHandle;
                // KontoType.Sachkonto is turned into its numeric value through the "d" format
                // string, because GetKonto takes a short.
                trans.Buchung.KontoSoll = man.KontenManager.GetKonto(kond.ErloesminderungsKonto, short.Parse(Renlarex.OfficeLine.Engine.KontoType.Sachkonto.ToString("d")));
                trans.Buchung.KontoHaben = man.KontenManager.GetKonto(kond.RueckstellungKonto, short.Parse(Renlarex.OfficeLine.Engine.KontoType.Sachkonto.ToString("d")));

                trans.Buchung.BelegDatum = pos.Parent.Belegdatum;
                trans.Buchung.BuchungsDatum = DateFunctions.AppDate;
                trans.Buchung.BelegNummer = pos.Parent.BelegnummerFormatiert;
                trans.Buchung.BuchungsText = string.Format("{0} {1} {2}", pos.Artikelnummer, kond.BezeichnungListe, kond.BezeichnungGruppe);
                trans.Buchung.BuchungsBetrag = kond.Betrag.GetValueOrDefault() * wirkung;
                trans.Buchung.BuchungsBetragEW = kond.BetragEW.GetValueOrDefault() * wirkung;

                // Kostenbuchung
                var koba = trans.Buchung.KostenBuchungenSoll.Add();
                // The cost booking carries exactly the booking amounts.
                koba.Betrag = trans.Buchung.BuchungsBetrag;
                koba.BetragEW = trans.Buchung.BuchungsBetragEW;
                // The cost centre comes from the position if set, else from the document, else
                // from the fixed account for the period.
                string kostenstelle = string.IsNullOrWhiteSpace(pos.Kostenstelle) ? pos.Parent.Kostenstelle : pos.Kostenstelle;
                if (string.IsNullOrWhiteSpace(kostenstelle))
                    kostenstelle = man.FestkontenManager.GetFestkonto(short.Parse(Renlarex.OfficeLine.Engine.KontoType.Kostenstelle.ToString("d")), pos.Parent.Periode).Kontonummer;
                koba.KostenstellenNummer = kostenstelle;

                // The cost unit follows the same three-step fallback as the cost centre.
                string kostentraeger = string.IsNullOrWhiteSpace(pos.Kostentraeger) ? pos.Parent.Kostentraeger : pos.Kostentraeger;
                if (string.IsNullOrWhiteSpace(kostentraeger))
                    kostentraeger = man.FestkontenManager.GetFestkonto(short.Parse(Renlarex.OfficeLine.Engine.KontoType.Kostentraeger.ToString("d")), pos.Parent.Periode).Kontonummer;
                koba.KostentraegerNummer = kostentraeger;

                trans.Buchung.Attribut = 4202761;

                // Op
                var op = trans.Buchung.OPPositionen.Add();
                op.Betrag = trans.Buchung.BuchungsBetrag;
                op.KontokorrentNummer = pos.Parent.VKRechnungsempfaenger;
                op.KontoTyp = short.Parse(Renlarex.OfficeLine.Engine.KontoType.Konto.ToString("d"));
                op.OPNummer = pos.Parent.BelegnummerFormatiert;

                // Cleared so that a failing Update leaves only its own messages in the summary.
                man.ApplicationStateInfo.Clear();
                // Update returns the new transaction number. A value of 0 means the booking was
                // not saved.
                kond.Tan = trans.Update(true);
                if (kond.Tan == 0)
                    throw new Renlarex.OfficeLine.Shared.OfficeLineException(man.ApplicationStateInfo.GetDescriptionSummary());

                // Persisting the Tan is what lets DeletePelriroBuchungen find and reverse this
                // booking later.
                KonditionenVKData.UpdateTransactionTan(man, kond);

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        /// <summary>
        /// Posts one document-level condition through the Buchungssatz API. The revenue-reduction
        /// account is debited and the invoice recipient's customer account is credited.
        /// </summary>
        public static void UebergabePelriroKonditionen(Renlarex.OfficeLine.Engine.Mandant man, KonditionAbfItem kond, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            try
            {
                // The comparison ignores case, so "Debitor" and "DEBITOR" are both accepted.
                if (kond.RueckstellungKonto.ToLower() != "debitor".ToLower())
                    throw new InvalidOperationException("Only for Rechnungsunwirksame konditionen with RueckstellungKonto = 'Debitor'");

                // Unlike the position overload, no Calculate call happens here, so Betrag must
                // already hold the amount. A null or zero amount posts nothing.
                if (kond.Betrag.GetValueOrDefault() == 0)
                    return;

                var wirkung = beleg.Belegart.StatistikUmsatzWirkung;
                var sitzung = new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Sitzung(man);
                var buchungssatz = new Renlarex.OfficeLine.Pelriro.Buchungserfassung.Buchungssatz(man, beleg.Belegjahr, beleg.Periode, false, false, "", beleg.Belegdatum, DateFunctions.AppDate, 1);
                buchungssatz.SitzungsHandle = sitzung.GetCurrentHandle(beleg.Periode, "Konditionen", DateTime.Today, 1, 0, man.Benutzer.Name, true, false);
                buchungssatz.SetKontoSoll(kond.ErloesminderungsKonto, Renlarex.OfficeLine.Engine.KontoType.Sachkonto, true, "");
                // Crediting the customer account uses the formatted document number as the OP
                // reference.
                buchungssatz.SetKontoHaben(beleg.VKRechnungsempfaenger, Renlarex.OfficeLine.Engine.KontoType.Konto, true, beleg.BelegnummerFormatiert);
                buchungssatz.BelegDatum = beleg.Belegdatum;
                buchungssatz.BuchungsDatum = DateFunctions.AppDate;
                buchungssatz.BelegNummer = beleg.BelegnummerFormatiert;
                buchungssatz.BuchungsText = string.Format("{0} {1}", kond.BezeichnungListe, kond.BezeichnungGruppe);
                buchungssatz.Periode = beleg.Periode;
                buchungssatz.BuchungsBetrag.BetragEW = kond.BetragEW.GetValueOrDefault() * wirkung;
                buchungssatz.BuchungsBetrag.Betrag = kond.Betrag.GetValueOrDefault() * wirkung;
                buchungssatz.Buchungsart.Attribut = 90457;

                // Only the document's cost centre and cost unit are used, each falling back to the
                // fixed account for the period when blank.
                var kostenstelle = beleg.Kostenstelle;
                if (string.IsNullOrWhiteSpace(kostenstelle))
                    kostenstelle = man.FestkontenManager.GetFestkonto(short.Parse(Renlarex.OfficeLine.Engine.KontoType.Kostenstelle.ToString("d")), beleg.Periode).Kontonummer;

                var kostentraeger = beleg.Kostentraeger;
                if (string.IsNullOrWhiteSpace(kostentraeger))
                    kostentraeger = man.FestkontenManager.GetFestkonto(short.Parse(Renlarex.OfficeLine.Engine.KontoType.Kostentraeger.ToString("d")), beleg.Periode).Kontonummer;
                // The cost booking uses the same scaled amount as the booking itself.
                buchungssatz.KostenBuchungenSoll.Add(kostenstelle, kostentraeger, kond.Betrag.GetValueOrDefault() * wirkung, false);
                // AddOPAnlage opens an item with the document number and date for the scaled
                // amount.
                buchungssatz.OPPositionen.AddOPAnlage(beleg.BelegnummerFormatiert, beleg.Belegdatum, kond.Betrag.GetValueOrDefault() * wirkung);

                // The save object is bound to the same session handle and booking date as the
                // booking record.
                Renlarex.OfficeLine.Pelriro.Buchungserfassung.BuchungssatzSave save = new Renlarex.OfficeLine.Pelriro.Buchungserfassung.BuchungssatzSave(man, buchungssatz.SitzungsHandle, buchungssatz.BuchungsDatum);

                try
                {
                    save.SaveNew(buchungssatz, true);

                    // SaveNew fills the Tan on the booking record. It is copied to the condition
                    // and persisted so the deletion path can reverse it.
                    kond.Tan = buchungssatz.Tan;
                    KonditionenVKData.UpdateTransactionTan(man, kond);
                }
                catch (Exception)
                {
                    throw;
                }

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


    }
}
