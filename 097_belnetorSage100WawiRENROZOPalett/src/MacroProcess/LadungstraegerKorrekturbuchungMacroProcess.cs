/*
 * Posts a manual correction booking for one kind of load carrier against an account. Execute reads
 * the movement code, date, reference, account, forwarder, carrier name, count and type from the
 * parameters. It then resolves the movement type, opens a booking job and sorts the carrier into
 * the delivered or returned list of a container, depending on the movement's effect and the
 * account type. SaveVerleihbuchung adds each qualifying list entry to the job and collects
 * problems in a shared ApplicationStateInfo, which decides whether the call is cancelled.
 */
using System;
using System.Data;
using System.Linq;
using belnetor.OfficeLine.Wawi.Verleihung;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    public class LadungstraegerKorrekturbuchungMacroProcess : MacroProcessBase
    {
        protected override string Name
        {
            get { return "LadungstraegerKorrekturbuchungMacroProcess"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;
                // asi is shared with SaveVerleihbuchung and is checked after the switch to decide
                // whether the call is cancelled.
                ApplicationStateInfo asi = new ApplicationStateInfo();
                string methodName = ConversionHelper.ToString(parameters.TryGetItem("_Method").Value);
                switch (methodName)
                {
                    case "LadungstraegerKorrekturbuchungExecute":
                        short bewegungskennung = ConversionHelper.ToInt16(parameters.TryGetItem("_Bewegungskennung").Value);
                        DateTime datum = ConversionHelper.ToDateTime(parameters.TryGetItem("_Bewegungsdatum").Value);
                        string referenz = ConversionHelper.ToString(parameters.TryGetItem("_Bewegungsreferenz").Value);
                        string kto = ConversionHelper.ToString(parameters.TryGetItem("_EmpfaengerKto").Value);
                        string spedition = ConversionHelper.ToString(parameters.TryGetItem("_EmpfaengerSpedition").Value);
                        var ladungstraegerName = ConversionHelper.ToString(parameters.TryGetItem("_Ladungstraeger").Value);
                        var anzahl = ConversionHelper.ToInt32(parameters.TryGetItem("_Anzahl").Value);
                        Ladungstraegertyp ladungstraegerTyp = (Ladungstraegertyp)ConversionHelper.ToInt32(parameters.TryGetItem("_LadungstraegerTyp").Value);

                        var verleihbewegungsart = new Verleihbewegungsarten().VerleihbewegungsArt(Mandant, bewegungskennung);
                        // An unknown movement code, or one whose effect is Keine, leaves the
                        // switch before any job is opened, so nothing is booked and no cancel is
                        // raised.
                        if (verleihbewegungsart == null) break;
                        if (verleihbewegungsart.Wirkung == (int)LadungstraegerVerursacher.Keine)
                            break;
                        var verleihbuchungen = new Verleihbuchungen();
                        int jobID = verleihbuchungen.AbfVerleihbuchungJobInit(Mandant, verleihbewegungsart.Kennung, datum,
                                                                  referenz, null, 0, 66, null, asi, true);
                        // Wirkung is cast straight to the causer enum, so its integer values must
                        // line up with those of LadungstraegerVerursacher.
                        var verursacher = (LadungstraegerVerursacher)verleihbewegungsart.Wirkung;
                        var container = new LadungstraegerContainer();
                        var ltTemp = LadungstraegerData.Get(Mandant.MainDevice.RealConnection(),
                                                            Mandant.MainDevice.RealTransaction(), Mandant.Id,
                                                            ladungstraegerName, ladungstraegerTyp);
                        // The loaded carrier record is overwritten with the requested count,
                        // causer and type before it is merged into the container.
                        ltTemp.Anzahl = anzahl;
                        ltTemp.Verursacher = verursacher;
                        ltTemp.Typ = ladungstraegerTyp;

                        var kontokorrentItem = Mandant.MainDevice.Entities.Kontokorrent.GetItem(kto, Mandant.Id);
                        if (kontokorrentItem != null)
                        {
                            // For a K account, a returner goes to LtRueck and a recipient goes to
                            // LtLief. For a D account, and for an account that is not found, the
                            // mapping is reversed. An existing account of any other type gets no
                            // entry, so nothing is booked.
                            if (kontokorrentItem.KtoArt == "K")
                            {
                                if (verursacher == LadungstraegerVerursacher.Rueckgeber)
                                    container.LtRueck.Merge(ltTemp);
                                if (verursacher == LadungstraegerVerursacher.Emfpaenger)
                                    container.LtLief.Merge(ltTemp);
                            }
                            else if (kontokorrentItem.KtoArt == "D")
                            {
                                if (verursacher == LadungstraegerVerursacher.Rueckgeber)
                                    container.LtLief.Merge(ltTemp);
                                if (verursacher == LadungstraegerVerursacher.Emfpaenger)
                                    container.LtRueck.Merge(ltTemp);
                            }
                        }
                        else
                        {
                            if (verursacher == LadungstraegerVerursacher.Rueckgeber)
                                container.LtLief.Merge(ltTemp);
                            if (verursacher == LadungstraegerVerursacher.Emfpaenger)
                                container.LtRueck.Merge(ltTemp);
                        }

                        // Only entries with an article number and a positive count are posted; for
                        // example, an _Anzahl of 0 produces no booking at all.
                        foreach (var lt in container.LtLief.Where(lt => !string.IsNullOrWhiteSpace(lt.Artikelnummer) && lt.Anzahl > 0))
                        {
                            SaveVerleihbuchung(jobID, lt, verleihbuchungen, verleihbewegungsart, kto, spedition, datum, asi);
                        }

                        foreach (var lt in container.LtRueck.Where(lt => !string.IsNullOrWhiteSpace(lt.Artikelnummer) && lt.Anzahl > 0))
                        {

                            SaveVerleihbuchung(jobID, lt, verleihbuchungen, verleihbewegungsart, kto, spedition, datum, asi);
                        }



                        break;
                }
                // Any entry that SaveVerleihbuchung appended to asi makes the call report cancel
                // with the summarized descriptions. Bookings already added to the job are not
                // undone here.
                if (asi.Count > 0)
                {
                    cancel = true;
                    cancelMessage = asi.GetDescriptionSummary();
                }
                return parameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Adds one booking line for a carrier to the open job and returns whether the add
        /// succeeded. The recipient is the forwarder when it is non-blank and exists as an account
        /// for the current client, otherwise it is the account number. For example, forwarder "X"
        /// with no matching account row books to kto.
        /// </summary>
        private bool SaveVerleihbuchung(int jobID, LadungstraegerItem lt, Verleihbuchungen verleihbuchungen, Verleihbewegungsart bewegungsart, string kto, string spedition, DateTime datum, ApplicationStateInfo errors)
        {
            spedition = ConversionHelper.ToString(spedition);

            if (!string.IsNullOrWhiteSpace(spedition))
            {

                var query = "select Kto from ELBELORKontokorrent where Mandant = @Mandant and Kto = @empf";
                var exist = Mandant.MainDevice.Exists(query, new
                {
                    Mandant = Mandant.Id,
                    empf = spedition
                });
                if (!exist)
                    spedition = "";
            }
            if (string.IsNullOrWhiteSpace(spedition))
                spedition = kto;

            var vb = new Verleihbuchung()
            {
                Job = jobID,
                Kennung = bewegungsart.Kennung,
                MengeBasis = lt.Anzahl,
                Artikelnummer = lt.Artikelnummer,
                Empfaenger = spedition,
                Online = true,
                CancelOnError = false,
                dtBewegungsdatum = datum
            };

            // On failure, the job's messages are recorded as an error prefixed with the carrier
            // position, and false is returned without setting BuchungID.
            if (!verleihbuchungen.AbfVerleihbuchungJobAddItem(Mandant, vb))
            {
                errors.AppendError(250200805, string.Format("Pos.{0} {1}", lt.Ladungstraeger, vb.Meldungen));
                return false;
            }
            // The new booking id is stored on the carrier item. If the add switched the booking
            // off Online, a warning is recorded but the result is still true.
            lt.BuchungID = vb.IDNeu;
            if (!vb.Online)
                errors.AppendWarning(25020, "Pos." + lt.Ladungstraeger + " " + vb.Meldungen);

            return true;
        }

        protected override void Prepare()
        {
            // no implementation needed
        }
    }
}
