/*
 * Attaches load carriers (Ladungstraeger) to a document (Beleg) of a client (Mandant) and books
 * them as rental movements. A caller builds the manager with GetFromBeleg and may add manual
 * delivery or return carriers with AddLadungstraeger. It then calls Execute, which loads the
 * carrier container, rebuilds the automatic carriers from the document's pallet structure, books
 * the carriers into a new rental job and saves the container. Booking first deletes the job whose
 * id is stored in the document's USER_LadungstraegerJobID property. It then opens a new job and
 * writes that job's id back, so each run replaces the previous job. BelegartMitLadungstraeger
 * tells whether the document type has load carriers enabled at all.
 */
using belnetor.OfficeLine.Wawi.Verleihung;
using belnetor.OfficeLine.Wawi.Verleihung.abaEnum;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Configuration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System.Linq;
using AccountFormPosting = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public class LadungstraegerManager
    {
        /// <summary>
        /// Security application id passed to the rental system when a booking job is initialised.
        /// </summary>
        private const int SecurityAppIdLadungstraeger = 66;
        private readonly Mandant _man;
        private readonly Beleg _beleg;

        /// <summary>
        /// Private, so instances are created only through GetFromBeleg.
        /// </summary>
        private LadungstraegerManager(Mandant man, Beleg beleg)
        {
            _man = man;
            _beleg = beleg;
        }

        public static LadungstraegerManager GetFromBeleg(Mandant man, Beleg beleg)
        {
            return new LadungstraegerManager(man, beleg);
        }

        /// <summary>
        /// Handles manual carriers only; automatic ones come from the pallets in Execute. It loads
        /// the carrier item by id and type, sets count, causer and type, and merges it into the
        /// delivery list or the return list depending on the causer.
        /// </summary>
        public void AddLadungstraeger(string ladungstraeger,
                                        Ladungstraegertyp typ,
                                        LadungstraegerVerursacher verursacher,
                                        int anzahl)
        {
            if (verursacher == LadungstraegerVerursacher.Automatisch)
                throw new System.InvalidOperationException("Method not allowed for Auto Ladungstraeger");

            LadungstraegerContainer ltContainer = LadungstraegerDataAbf.GetLadungstraegerContainer(_man, _beleg);

            LadungstraegerItem lt = LadungstraegerData.Get(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, ladungstraeger, typ);
            lt.Anzahl = anzahl;
            lt.Verursacher = verursacher;
            lt.Typ = typ;

            if (verursacher == LadungstraegerVerursacher.Lieferung)
                ltContainer.LtLief.Merge(lt);

            if (verursacher == LadungstraegerVerursacher.Ruecklieferung)
                ltContainer.LtRueck.Merge(lt);
        }

        public void Execute()
        {
            var ltContainer = LadungstraegerDataAbf.GetLadungstraegerContainer(_man, _beleg);

            PaletteItemCollection paletteCollection = PalettenDataAbf.GetPalettenFullStructure(_man, _beleg);

            // Automatic carriers are rebuilt only when the document has pallets; otherwise LtAuto
            // keeps what the container already held.
            if (paletteCollection != null && paletteCollection.Any())
                ltContainer.RefreshLadungstraegerAuto(paletteCollection);

            // With all three lists empty nothing is booked or saved, and a rental job from an
            // earlier run is left in place.
            if (!ltContainer.LtAuto.Any() && !ltContainer.LtLief.Any() && !ltContainer.LtRueck.Any())
                return;

            ProcessVerleihBuchung(ltContainer);

            // Runs after booking, when each booked item already carries the BuchungID assigned in
            // SaveVerleibuchung.
            LadungstraegerDataAbf.Save(_man, _beleg.Handle, _beleg.Erfassungsart == AccountFormPosting.Delivery, ltContainer.GetAll());
        }

        private void DeleteVerleihbuchungen()
        {
            // Id of the job written by ProcessVerleihBuchung on the previous run; 0 means no job
            // is recorded, so there is nothing to delete.
            int jobId = ConversionHelper.ToInt32(_beleg.UserProperties["USER_LadungstraegerJobID"].Value);
            if (jobId == 0)
                return;

            var verleihungVerleihbuchungen = new Verleihbuchungen();

            verleihungVerleihbuchungen.AbfVerleihbuchungJobDelete(_man, jobId, false, _beleg.Errors);
        }

        /// <summary>
        /// Speicher der Verleihbuchung.
        /// </summary>
        private bool SaveVerleibuchung(int jobId, LadungstraegerItem lt)
        {
            // Adds one carrier as an item of the given job. It returns true without booking when
            // the document type has no movement kind, false when the movement kind cannot be
            // loaded or the add fails. The movement kind is resolved again for each item.
            var libVerleihungBuchungen = new Verleihbuchungen();

            VerleihWirkung wirkKennungVerleih = BasicFunctions.BelegartGetVerleihbewegungsArtKennung(_man, _beleg.Kennzeichen);

            if (wirkKennungVerleih == VerleihWirkung.None)
                return true; 

            var bewegungsArtNeu = new Verleihbewegungsarten().VerleihbewegungsArt(_man, (short)wirkKennungVerleih);
            if (bewegungsArtNeu == null)
                return false;

            var empf = ConversionHelper.ToString(_beleg.UserProperties["USER_Spedition"].Value);

            // A carrier account that does not exist in ELBELORKontokorrent is discarded, so the
            // document account is used instead.
            if (!string.IsNullOrWhiteSpace(empf))
            {
                const string sqlEmpfaenger = "select Kto from ELBELORKontokorrent where Mandant = @Mandant and Kto = @empf";

                bool empfaengerExist = _man.MainDevice.Exists(sqlEmpfaenger, new { Mandant = (short)_man.Id, empf = empf });
                if (!empfaengerExist)
                    empf = "";
            }

            // Example: USER_Spedition holds an account missing from ELBELORKontokorrent, so empf
            // becomes empty and the document account A0Konto receives the booking.
            if (string.IsNullOrWhiteSpace(empf))
                empf = _beleg.A0Konto;

            // MengeBasis keeps the sign of Anzahl; return carriers arrive here negated by
            // ProcessVerleihBuchung.
            var libVerleihBuchung = new Verleihbuchung
            {
                Job = jobId,
                Kennung = (short)wirkKennungVerleih,
                MengeBasis = lt.Anzahl,
                Artikelnummer = lt.Artikelnummer,
                Empfaenger = empf,
                Online = true,
                CancelOnError = false,
                dtBewegungsdatum = _beleg.Belegdatum
            };
            // A failed add records an error naming the carrier. Callers ignore the result, so the
            // remaining carriers are still booked.
            if (!libVerleihungBuchungen.AbfVerleihbuchungJobAddItem(_man, libVerleihBuchung))
            {
                _beleg.Errors.AppendError(250200805, $"Pos.{lt.Ladungstraeger} {libVerleihBuchung.Meldungen}");
                return false;
            }
            else
            {
                lt.BuchungID = libVerleihBuchung.IDNeu;

                // Online is set true above; if the add call clears it, the booking still counts as
                // done but a warning is added to the document.
                if (!libVerleihBuchung.Online)
                    _beleg.Errors.AppendWarning(25020, $"Pos.{lt.Ladungstraeger} {libVerleihBuchung.Meldungen}");

                return true;
            }
        }

        /// <summary>
        /// Books only when the document type maps to a movement kind that exists and has an effect.
        /// In that case it replaces the previous job with a new one.
        /// </summary>
        private void ProcessVerleihBuchung(LadungstraegerContainer ltContainer)
        {
            if (_beleg == null)
                return;

            VerleihWirkung wirkKennung = BasicFunctions.BelegartGetVerleihbewegungsArtKennung(_man, _beleg.Kennzeichen);
            if (wirkKennung == VerleihWirkung.None)
                return;

            var bewegungsArt = new Verleihbewegungsarten().VerleihbewegungsArt(_man, (short)wirkKennung);
            if (bewegungsArt == null)
                return;

            if (bewegungsArt.Wirkung == Verleihwirkungen.Keine)
                return;

            // Zuerst bestehende Buchungen löschen
            DeleteVerleihbuchungen();

            // Job im Verleih anlegen
            Verleihbuchungen verleihungVerleihbuchungen = new Verleihbuchungen();
            // The silent flag is false unless the document bag carries belnetorSilentMode.
            var silentModeShortValue = _beleg.Bag.ExistParameter("belnetorSilentMode")
                ? ConversionHelper.ToBoolean(_beleg.Bag.ShortValues["belnetorSilentMode"])
                : false;
            // The job is opened for the movement kind, the document date and the formatted
            // document number; errors go to the document's error list.
            int jobId = verleihungVerleihbuchungen.AbfVerleihbuchungJobInit(
                _man,
                bewegungsArt.Kennung,
                _beleg.Belegdatum,
                _beleg.BelegnummerFormatiert,
                null,
                0,
                SecurityAppIdLadungstraeger,
                null,
                _beleg.Errors,
                silentModeShortValue
            );
            // The new job id is stored both with the carrier data and on the document, so the next
            // run can delete this job before booking again.
            LadungstraegerDataAbf.UpdateVerleihJobId(_man, _beleg.Handle, jobId, _beleg.Erfassungsart == AccountFormPosting.Delivery);
            _beleg.set_UserProperty("USER_LadungstraegerJobID", jobId);

            // Carriers without an article number or with a count of zero or less are skipped in
            // all three loops.
            foreach (var lt in ltContainer.LtAuto.Where(lt => !string.IsNullOrWhiteSpace(lt.Artikelnummer) && lt.Anzahl > 0))
                SaveVerleibuchung(jobId, lt);
            foreach (var lt in ltContainer.LtLief.Where(lt => !string.IsNullOrWhiteSpace(lt.Artikelnummer) && lt.Anzahl > 0))
                SaveVerleibuchung(jobId, lt);
            foreach (var lt in ltContainer.LtRueck.Where(lt => !string.IsNullOrWhiteSpace(lt.Artikelnummer) && lt.Anzahl > 0))
            {
                // A return of 3 carriers is booked as -3 and then set back to 3, so the container
                // saved afterwards keeps the positive count.
                lt.Anzahl *= -1;
                SaveVerleibuchung(jobId, lt);
                lt.Anzahl *= -1;
            }
        }

        /// <summary>
        /// Deliveries read USER_MitLadungstraeger from the sales document type and receipts read it
        /// from the purchase document type. Any other capture type, or a document type that cannot
        /// be found, gives false.
        /// </summary>
        public bool BelegartMitLadungstraeger()
        {
            if (_beleg.Erfassungsart == AccountFormPosting.Delivery)
            {
                var belegartVk = BelegartenData.GetVk(_man, _beleg.Kennzeichen);
                if (belegartVk == null) return false;
                return ConversionHelper.ToBoolean(belegartVk.UserDefinedFields["USER_MitLadungstraeger"].Value);
            }
            if (_beleg.Erfassungsart == AccountFormPosting.Receipt)
            {
                var belegartEk = BelegartenData.GetEk(_man, _beleg.Kennzeichen);
                if (belegartEk == null) return false;
                return ConversionHelper.ToBoolean(belegartEk.UserDefinedFields["USER_MitLadungstraeger"].Value);
            }
            return false;
        }
    }

}
