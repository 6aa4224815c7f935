/*
 * Checks and undoes the transfer of a document to accounting. ResetFibu skips documents whose type
 * has no accounting transfer or that carry no accounting handles, then runs DeleteFibuValidate.
 * DeleteFibuValidate throws if the document number is not above the one stored in
 * ELBELORBelegnachweise or if a booking lies in a locked period. ResetFibu then deletes the
 * accounting records through BelegFunctions.DeletePelriroBeleg and clears the handles on the
 * document. A one-time debtor address read before the delete is written back to KHKVKBelege, and
 * every error is raised as OfficeLineException.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Integration.Telrirel.Helper;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Integration.Telrirel
{
    public class TelrirelBelegPelriroHadler
    {
        /// <summary>
        /// A type without a number range counts as editable with no query. Otherwise the stored
        /// BelegNummer for this mandant, number range and year is read, and the document stays
        /// editable only if its number is strictly greater: with a stored 1050, number 1051 passes
        /// and 1050 fails.
        /// </summary>
        private static bool IstBelegEditableNachweis(Mandant man, Beleg beleg)
        {
            if (string.IsNullOrWhiteSpace(beleg.Belegart.Nummernkreis))
            {
                return true;
            }

            string cmdText = @"select BelegNummer from ELBELORBelegnachweise with (readuncommitted) where Mandant = @manId and Nummernkreis = @nummernkreis and Jahr = @jahr";

            int letzteBelegNummer = man.MainDevice.ExecuteScalar<int>(cmdText, new { manId = man.Id, nummernkreis = beleg.Belegart.Nummernkreis, jahr = beleg.Belegjahr });

            return beleg.Belegnummer > letzteBelegNummer;
        }

        /// <summary>
        /// Throws on the first failed check and returns normally only when every check passes.
        /// </summary>
        public static void DeleteFibuValidate(Mandant man, Beleg beleg)
        {
            if (!IstBelegEditableNachweis(man, beleg))
            {
                throw new Renlarex.OfficeLine.Shared.OfficeLineException(Properties.Resources.ErrBelegDarfNichtMehrVeraendertWerden);
            }

            // Collects each positive accounting handle, in this order, into a comma-separated
            // string. For FibuHandle 12 and VKFibuHandleWarenbestand 40 it becomes "12,40", which
            // the split below turns into two Tan values for the IN list.
            string periodenZuPruefen = "";
            if (beleg.FibuHandle > 0)
                periodenZuPruefen = beleg.FibuHandle.ToString();

            if (beleg.VKFibuHandleWareneinsatz > 0)
                periodenZuPruefen = string.IsNullOrWhiteSpace(periodenZuPruefen) ? beleg.VKFibuHandleWareneinsatz.ToString() : periodenZuPruefen + "," + beleg.VKFibuHandleWareneinsatz.ToString();

            if (beleg.VKFibuHandleWarenbestand > 0)
                periodenZuPruefen = string.IsNullOrWhiteSpace(periodenZuPruefen) ? beleg.VKFibuHandleWarenbestand.ToString() : periodenZuPruefen + "," + beleg.VKFibuHandleWarenbestand.ToString();

            if (beleg.VKFibuHandleVerrechneteAnzahlung > 0)
                periodenZuPruefen = string.IsNullOrWhiteSpace(periodenZuPruefen) ? beleg.VKFibuHandleVerrechneteAnzahlung.ToString() : periodenZuPruefen + "," + beleg.VKFibuHandleVerrechneteAnzahlung.ToString();

            if (beleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung > 0)
                periodenZuPruefen = string.IsNullOrWhiteSpace(periodenZuPruefen) ? beleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung.ToString() : periodenZuPruefen + "," + beleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung.ToString();

            // The join matches KHKOPNebensatz.Periode against Jahr*1000 + Periode, so period 7 of
            // year value Y matches Y*1000+7. Only locked periods (Gesperrt = -1) are kept, and the
            // ORDER BY makes the scalar the earliest matching period.
            string cmdText = @"SELECT KHKOPNebensatz.Periode AS BuchPer FROM KHKOPNebensatz WITH(ReadUncommitted)
                               INNER JOIN ELBELORMandantenPerioden with (readuncommitted) ON (KHKOPNebensatz.Periode = (ELBELORMandantenPerioden.Jahr*1000 + ELBELORMandantenPerioden.Periode) 
                               AND KHKOPNebensatz.Mandant = ELBELORMandantenPerioden.Mandant)
                               WHERE KHKOPNebensatz.Tan IN @fibuTanList 
                               AND ELBELORMandantenPerioden.Gesperrt = -1 AND KHKOPNebensatz.Mandant= @manId 
                               ORDER BY KHKOPNebensatz.Periode";

            string[] fibuTanList = periodenZuPruefen.Split(',');

            int buchper = man.MainDevice.ExecuteScalar<int>(cmdText, new { manId = man.Id, fibuTanList =  fibuTanList});
            // A positive period means a booking already lies in a locked period, so deletion is
            // refused with that period in the message.
            if (buchper > 0)
            {
                throw new OfficeLineException(string.Format(Properties.Resources.ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0Verbucht, buchper));
            }

            // The document's own period is checked as well only when the mandant's accounting
            // invoice transfer setting is positive.
            if (man.PropertyManager.PropertiesAllUsers.SchnittstelleRechnungswesenRechnungsuebergabe > 0)
            {
                cmdText = @" SELECT ELBELORMandantenPerioden.Gesperrt FROM ELBELORMandantenPerioden WITH(ReadUncommitted) 
                             WHERE @periode =(ELBELORMandantenPerioden.Jahr*1000 + ELBELORMandantenPerioden.Periode) AND ELBELORMandantenPerioden.Mandant= @manId";

                var isPeriodenGesperrt = man.MainDevice.ExecuteScalar<bool>(cmdText, new { periode = beleg.Periode, manId = man.Id });

                // If the document's own period is locked the method throws in every case; the
                // second query only supplies, for the message, the earliest booked period among
                // unlocked periods.
                if (isPeriodenGesperrt)
                {
                    cmdText = @"SELECT KHKOPNebensatz.Periode AS BuchPer FROM KHKOPNebensatz WITH(ReadUncommitted)
                               INNER JOIN ELBELORMandantenPerioden with (readuncommitted) ON (KHKOPNebensatz.Periode = (ELBELORMandantenPerioden.Jahr*1000 + ELBELORMandantenPerioden.Periode) 
                               AND KHKOPNebensatz.Mandant = ELBELORMandantenPerioden.Mandant)
                               WHERE KHKOPNebensatz.Tan IN @fibuTanList
                               AND ELBELORMandantenPerioden.Gesperrt = 0 AND KHKOPNebensatz.Mandant= @manId 
                               ORDER BY KHKOPNebensatz.Periode";

                    buchper = man.MainDevice.ExecuteScalar<int>(cmdText, new { manId = man.Id, fibuTanList = fibuTanList});
                    throw new OfficeLineException(string.Format(Properties.Resources.ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0VerbuchtBelegPeriodeX1Gesperrt, buchper, beleg.Periode));
                }
            }

            return;
        }

        /// <summary>
        /// Returns early, without any validation, when the type has no accounting transfer or all
        /// five checked handles are 0. A validation failure propagates before anything is deleted.
        /// </summary>
        public static void ResetFibu(Mandant man, Beleg beleg)
        {
            if (!beleg.Belegart.FibuUebergabe)
                return;

            if (beleg.FibuHandle == 0 && beleg.VKFibuHandleWarenbestand == 0 && beleg.VKFibuHandleWareneinsatz == 0 && beleg.VKFibuHandleVerrechneteAnzahlung == 0 && beleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung == 0)
                return;

            DeleteFibuValidate(man, beleg);
            var belegIstEinmalkunde = false;
            int einmalDebitorAdrNr = 0;
            // The one-time debtor lookup runs only for documents not already marked as one-time
            // customer whose account differs from the invoice recipient. A KtoTyp of 1 for that
            // debtor counts as one-time, and the address of the main open-item row for FibuHandle
            // is then kept for use after the delete.
            if (!beleg.VKIstA0Einmalkunde && beleg.A0Konto != beleg.VKRechnungsempfaenger)
            {
                string cmdText = @"select KtoTyp from ELBELORKontokorrent with (readuncommitted) where Mandant = @manId AND KtoArt = 'D' AND Kto = @VKRechnungsempfaenger";
                belegIstEinmalkunde = (1 == man.MainDevice.ExecuteScalar<short>(cmdText, new { manId = man.Id, VKRechnungsempfaenger = beleg.VKRechnungsempfaenger }));

                if (belegIstEinmalkunde)
                {
                    cmdText = @"select Adresse from KHKOPHauptsatz with (readuncommitted) where Mandant = @manId AND TAN = @FibuHandle";
                    einmalDebitorAdrNr = man.MainDevice.ExecuteScalar<int>(cmdText, new { manId = man.Id, FibuHandle = beleg.FibuHandle});
                }
            }

            // Clearing first means the Count check below sees only messages raised by
            // DeletePelriroBeleg.
            man.ApplicationStateInfo.Clear();

            if (BelegFunctions.DeletePelriroBeleg(man, 
                                               beleg.Erfassungsart, 
                                               beleg.Handle, 
                                               beleg.FibuHandle, 
                                               beleg.VKFibuHandleWareneinsatz, 
                                               beleg.VKFibuHandleWarenbestand, 
                                               beleg.VKFibuHandleVerrechneteAnzahlung, 
                                               beleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung, 
                                               beleg.VKFibuHandleVAROhneLeistungFremdwaehrung, 
                                               false))
            {
                // A delete that reports success but leaves messages is treated as a failure, and
                // nothing on the document is reset.
                if (man.ApplicationStateInfo.Count > 0)
                {
                    throw new OfficeLineException(man.ApplicationStateInfo.GetDescriptionSummary());
                }

                // The address read before the delete is stored both in KHKVKBelege and on the
                // document object.
                if (einmalDebitorAdrNr > 0)
                {
                    string cmdtext = @"update KHKVKBelege set A0EinmalkundeAdrNr = @einmalDebitorAdrNr where Mandant = @manId and BelId = @belId";
                    man.MainDevice.Execute(cmdtext, new { einmalDebitorAdrNr = einmalDebitorAdrNr, manId = man.Id, belId = beleg.Handle});
                    beleg.VKEinmalDebitorAdressNummer = einmalDebitorAdrNr;
                }

                // Zeroes the five handles checked at the top, so a repeated ResetFibu on this
                // object returns early. VKFibuHandleVAROhneLeistungFremdwaehrung, which is passed
                // to the delete, keeps its value.
                beleg.FibuHandle = 0;
                beleg.VKFibuHandleWarenbestand = 0;
                beleg.VKFibuHandleWareneinsatz = 0;
                beleg.VKFibuHandleVerrechneteAnzahlung = 0;
                beleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung = 0;
            }
            else
            {
                // A false result is raised as OfficeLineException with the collected messages.
                throw new Renlarex.OfficeLine.Shared.OfficeLineException(man.ApplicationStateInfo.GetDescriptionSummary());
            }
        }
    }
}
