/*
 * Loads, validates and writes back the Ladungsträger and Lagentrenner entries of a document. It
 * moves them between a JSON-serialized LadungstraegerContainer and the Abgang and Zugang position
 * sets of a LadungstraegerErfassungDataContainer. GetItem fills the data container from the JSON
 * and from the account and document type records, and adds the account's open loan stock. The
 * Validate methods check each new row, and CloseDialog turns the sets back into a container and
 * JSON. Only GutschriftErfassen and RechnungskorrekturEK are mapped. Errors set the shared
 * canceled flag and message, which the validate methods copy onto the data container.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;

using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Extensions;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common.Utilities;

using Newtonsoft.Json;

using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers;

#endregion

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData
{
    public class LadungstraegerErfassungManager
    {
        #region Private variables

        /// <summary>
        /// Set only by the Mandant constructor; the parameterless constructor leaves it null, and
        /// every database lookup below goes through it.
        /// </summary>
        private Mandant _mandant;

        /// <summary>
        /// Once true it stays true for this instance, because nothing after the constructor sets it
        /// back to false.
        /// </summary>
        private bool _canceled;

        /// <summary>
        /// Exception handlers append to this text, while a duplicate found in Validate replaces it.
        /// </summary>
        private string _canceledMessage;

        #endregion

        #region Constructors

        /// <summary>
        /// Leaves _mandant and _canceledMessage null and _canceled false.
        /// </summary>
        public LadungstraegerErfassungManager() { }

        public LadungstraegerErfassungManager(Mandant mandant)
        {
            _mandant = mandant;
            _canceled = false;
            _canceledMessage = string.Empty;
        }

        #endregion

        #region Properties

        public bool Canceled
        {
            get => _canceled;
        }

        public string CanceledMessage
        {
            get => _canceledMessage;
        }

        #endregion

        #region Public methods
        /// <summary>
        /// Fills bo from the arguments and the stored JSON, then adds the position rows and loan
        /// stock; bo is changed in place and returned. The JSON is kept twice: CloseDialog
        /// overwrites LadungstraegerErfassungJson, while LadungstraegerErfassungLoadJson keeps the
        /// state at load time. JSON that deserializes to null falls back to an empty container.
        /// </summary>
        public LadungstraegerErfassungDataContainer GetItem(LadungstraegerErfassungDataContainer bo, int belID, Erfassungsart erfassungsart, string kto, string kennzeichen, string ladungstraegerErfassungJson)
        {
            try
            {
                bo.BelID = belID;
                bo.Erfassungsart = (short)erfassungsart;
                bo.Kto = kto;
                bo.Kennzeichen = kennzeichen;
                bo.LadungstraegerErfassungJson = ladungstraegerErfassungJson;
                bo.LadungstraegerErfassungLoadJson = ladungstraegerErfassungJson;

                var ltaContainer = JsonConvert.DeserializeObject<LadungstraegerContainer>(ladungstraegerErfassungJson) ?? new LadungstraegerContainer();

                // For GutschriftErfassen the account is stored as the customer and for
                // RechnungskorrekturEK as the supplier. Any other Erfassungsart skips the account
                // fields, and the merge below then adds no positions.
                if (erfassungsart == Erfassungsart.GutschriftErfassen)
                {
                    bo.Kunde = kto;
                    var knKt = _mandant.MainDevice.Entities.Kontokorrent.GetItem(kto, _mandant.Id);
                    if (knKt != null)
                        bo.KundeMatchcode = _mandant.MainDevice.Entities.Kontokorrent.GetItem(kto, _mandant.Id).Matchcode;
                    var vkBelArt = _mandant.MainDevice.Entities.VKBelegarten.GetItem(kennzeichen);
                    if (vkBelArt != null)
                    {
                        // Wirkung starts from the delivered effect, is replaced by the return
                        // effect for return types, and falls back to the stock posting effect when
                        // it is still zero. For example, GGGeliefertWirkung 0, GGRetour false and
                        // LagerbuchungWirkung 1 give Wirkung 1.
                        bo.Wirkung = vkBelArt.GGGeliefertWirkung;
                        if (vkBelArt.GGRetour)
                            bo.Wirkung = vkBelArt.GGRetourWirkung;
                        if (bo.Wirkung == 0)
                            bo.Wirkung = vkBelArt.LagerbuchungWirkung;
                    }
                }
                else if (erfassungsart == Erfassungsart.RechnungskorrekturEK)
                {
                    bo.Lieferant = kto;

                    var knKt = _mandant.MainDevice.Entities.Kontokorrent.GetItem(kto, _mandant.Id);
                    if (knKt != null)
                        bo.LieferantMatchcode = _mandant.MainDevice.Entities.Kontokorrent.GetItem(kto, _mandant.Id).Matchcode;
                    var vkBelArt = _mandant.MainDevice.Entities.VKBelegarten.GetItem(kennzeichen);
                    if (vkBelArt != null)
                    {
                        bo.Wirkung = vkBelArt.GGGeliefertWirkung;
                        if (vkBelArt.GGRetour)
                            bo.Wirkung = vkBelArt.GGRetourWirkung;
                        if (bo.Wirkung == 0)
                            bo.Wirkung = Conversion.ToInt16(Conversion.ToInt32(vkBelArt.LagerbuchungWirkung) * -1);
                    }
                }
                // Positions and loan stock are appended to whatever the sets of bo already hold.
                MergeLadungstraegerContainerToBusinessObject(ltaContainer, bo, erfassungsart);

                bo.LadungstraegerVerleihbestand.AddRange(GetVerleihbestand(kto));

                return bo;
            }
            catch (Exception ex)
            {
                // The error is logged and recorded on this instance before it is rethrown to the
                // caller.
                TraceLog.LogException(ex);
                _canceled = true;
                _canceledMessage += ex.Message;

                throw ex;
            }

        }

        /// <summary>
        /// Builds a fresh container from the edited position sets, restores LtAuto from the
        /// load-time JSON and stores the result as JSON on bo. LtAuto has to be copied because the
        /// reverse merge writes only to LtLief and LtRueck. Without that copy, the auto entries
        /// read in GetItem would not reach the saved JSON.
        /// </summary>
        public LadungstraegerContainer CloseDialog(LadungstraegerErfassungDataContainer bo)
        {
            try
            {
                var ltaContainer = new LadungstraegerContainer();

                MergeBusinessObjectToLadungstraegerContainer(ltaContainer, bo, (Erfassungsart)bo.Erfassungsart);

                var currInitLtaContainer = JsonConvert.DeserializeObject<LadungstraegerContainer>(bo.LadungstraegerErfassungLoadJson) ?? new LadungstraegerContainer();

                ltaContainer.LtAuto.Clear();
                ltaContainer.LtAuto.AddRange(currInitLtaContainer.LtAuto);

                bo.LadungstraegerErfassungJson = JsonConvert.SerializeObject(ltaContainer);

                return ltaContainer;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                _canceled = true;
                _canceledMessage += ex.Message;

                throw ex;
            }
        }

        /// <summary>
        /// Checks the new row of both Ladungsträger sets against the Verursacher side that set
        /// stands for, then copies the instance's flag and message onto bo. The sides mirror the
        /// merge mapping: for GutschriftErfassen Abgang is the Kunde side and Zugang the Lager
        /// side, and for RechnungskorrekturEK it is the reverse.
        /// </summary>
        public void ValidateLadungstraeger(LadungstraegerErfassungDataContainer bo)
        {
            if (bo.Erfassungsart == (short)Erfassungsart.GutschriftErfassen)
            {
                Validate(bo.LadungstraegerAbgang, LadungstraegerVerursacher.Kunde);
                Validate(bo.LadungstraegerZugang, LadungstraegerVerursacher.Lager);
            }
            else if (bo.Erfassungsart == (short)Erfassungsart.RechnungskorrekturEK)
            {
                Validate(bo.LadungstraegerAbgang, LadungstraegerVerursacher.Lager);
                Validate(bo.LadungstraegerZugang, LadungstraegerVerursacher.Kunde);
            }


            bo.Canceled = Canceled;
            bo.CanceledMessage = CanceledMessage;
        }

        /// <summary>
        /// Works like ValidateLadungstraeger, but for the two Lagentrenner sets.
        /// </summary>
        public void ValidateLagentrenner(LadungstraegerErfassungDataContainer bo)
        {
            if (bo.Erfassungsart == (short)Erfassungsart.GutschriftErfassen)
            {
                Validate(bo.LagentrennerAbgang, LadungstraegerVerursacher.Kunde);
                Validate(bo.LagentrennerZugang, LadungstraegerVerursacher.Lager);
            }
            else if (bo.Erfassungsart == (short)Erfassungsart.RechnungskorrekturEK)
            {
                Validate(bo.LagentrennerAbgang, LadungstraegerVerursacher.Lager);
                Validate(bo.LagentrennerZugang, LadungstraegerVerursacher.Kunde);
            }


            bo.Canceled = Canceled;
            bo.CanceledMessage = CanceledMessage;
        }

        /// <summary>
        /// Handles at most one new row, the first whose VerursacherIntern is -1; if there is none,
        /// nothing changes. That row always receives the given Verursacher. Its VerursacherIntern
        /// changes from -1 only when no other row has the same Kennzeichen with a positive
        /// Verursacher and VerursacherIntern. The new row still holds -1 during the check, so it
        /// never matches itself. For example, a row A with 1/1 plus a new row A with -1 ends
        /// canceled, and the new row keeps -1.
        /// </summary>
        public void Validate(DataContainerSet<LadungstraegerErfassungPositionDataContainer> datacontainerset, LadungstraegerVerursacher verursacher)
        {
            try
            {
                //Neuen LT der mit -1 initialisiert wurde überprüfen
                var newLtItem = datacontainerset.FirstOrDefault(p => p.VerursacherIntern == -1);
                if (newLtItem == null)
                    return;

                newLtItem.Verursacher = (short)verursacher;

                //keine Doppelten LT´s zulässig außer default ltr
                if (datacontainerset.Where(p => p.VerursacherIntern > 0 && p.Verursacher > 0 && p.Kennzeichen == newLtItem.Kennzeichen).Any())
                {
                    _canceled = true;
                    // This replaces any earlier message instead of appending to it.
                    _canceledMessage = "Mehrfach erfasste Ladungsträger/Lagentrenner sind nicht möglich.";
                }
                else
                {
                    // A positive value stops later calls from treating the row as new, and it
                    // makes the row count in the duplicate check for the next new row.
                    newLtItem.VerursacherIntern = (short)verursacher;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                _canceled = true;
                _canceledMessage += ex.Message;

                throw ex;
            }
        }

        /// <summary>
        /// Spreads the container's lists over the four position sets by Erfassungsart, passing each
        /// list once per type so that the type filter decides the target set. For
        /// GutschriftErfassen, LtAuto and LtLief go to Abgang and LtRueck goes to Zugang. For
        /// RechnungskorrekturEK, LtRueck goes to Abgang and LtLief and LtAuto go to Zugang. Other
        /// values add nothing.
        /// </summary>
        public void MergeLadungstraegerContainerToBusinessObject(LadungstraegerContainer ltContainer, LadungstraegerErfassungDataContainer bo, Erfassungsart erfassungsart)
        {
            if (erfassungsart == Erfassungsart.GutschriftErfassen)
            {
                //Kunde
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtAuto, bo.LadungstraegerAbgang, Ladungstraegertyp.Ladungstraeger);
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtLief, bo.LadungstraegerAbgang, Ladungstraegertyp.Ladungstraeger);
                //Lager
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtRueck, bo.LadungstraegerZugang, Ladungstraegertyp.Ladungstraeger);

                //Kunde
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtAuto, bo.LagentrennerAbgang, Ladungstraegertyp.Lagentrenner);
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtLief, bo.LagentrennerAbgang, Ladungstraegertyp.Lagentrenner);
                //Lager
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtRueck, bo.LagentrennerZugang, Ladungstraegertyp.Lagentrenner);
            }
            else if (erfassungsart == Erfassungsart.RechnungskorrekturEK)
            {
                //Lager
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtRueck, bo.LadungstraegerAbgang, Ladungstraegertyp.Ladungstraeger);
                //Kunde
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtLief, bo.LadungstraegerZugang, Ladungstraegertyp.Ladungstraeger);
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtAuto, bo.LadungstraegerZugang, Ladungstraegertyp.Ladungstraeger);

                //Lager
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtRueck, bo.LagentrennerAbgang, Ladungstraegertyp.Lagentrenner);
                //Kunde
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtLief, bo.LagentrennerZugang, Ladungstraegertyp.Lagentrenner);
                MergeLadungstraegerCollectionToBusinessObject(ltContainer.LtAuto, bo.LagentrennerZugang, Ladungstraegertyp.Lagentrenner);
            }
        }

        private void MergeLadungstraegerCollectionToBusinessObject(LadungstraegerCollection ltCollection, DataContainerSet<LadungstraegerErfassungPositionDataContainer> boLadungstraeger, Ladungstraegertyp ladungstraegertyp)
        {

            foreach (var ltaItem in ltCollection)
            {
                // Entries of the other Ladungstraegertyp are left for the call that passes the
                // matching set.
                if (ltaItem.Typ != ladungstraegertyp)
                    continue;

                // VerursacherIntern takes the stored Verursacher, so Validate sees a loaded row as
                // new only if that value is -1. Bewegungsart always starts empty.
                var ltBoItem = new LadungstraegerErfassungPositionDataContainer()
                {
                    Kennzeichen = ltaItem.Ladungstraeger,
                    Bezeichnung = ltaItem.Bezeichnung,
                    Anzahl = ltaItem.Anzahl,
                    Faktor = ltaItem.AnzahlFaktor,
                    Berechnung = (short)ltaItem.Berechnungsart,
                    Bewegungsart = string.Empty,
                    Verursacher = (short)ltaItem.Verursacher,
                    VerursacherIntern = (short)ltaItem.Verursacher
                };

                boLadungstraeger.Add(ltBoItem);
            }
        }

        /// <summary>
        /// Reverses the container-to-object merge and writes only to LtLief and LtRueck. For both
        /// Erfassungsart values, the Kunde side of a pair goes to LtLief and the Lager side goes to
        /// LtRueck. LtAuto is not filled here, and CloseDialog restores it separately.
        /// </summary>
        public void MergeBusinessObjectToLadungstraegerContainer(LadungstraegerContainer ltContainer, LadungstraegerErfassungDataContainer bo, Erfassungsart erfassungsart)
        {
            if (erfassungsart == Erfassungsart.GutschriftErfassen)
            {
                MergeBusinessObjectToLadungstraegerCollection(ltContainer.LtLief, bo.LadungstraegerAbgang, Ladungstraegertyp.Ladungstraeger, LadungstraegerVerursacher.Kunde);
                MergeBusinessObjectToLadungstraegerCollection(ltContainer.LtRueck, bo.LadungstraegerZugang, Ladungstraegertyp.Ladungstraeger, LadungstraegerVerursacher.Lager);

                MergeBusinessObjectToLadungstraegerCollection(ltContainer.LtLief, bo.LagentrennerAbgang, Ladungstraegertyp.Lagentrenner, LadungstraegerVerursacher.Kunde);
                MergeBusinessObjectToLadungstraegerCollection(ltContainer.LtRueck, bo.LagentrennerZugang, Ladungstraegertyp.Lagentrenner, LadungstraegerVerursacher.Lager);
            }
            else if (erfassungsart == Erfassungsart.RechnungskorrekturEK)
            {
                MergeBusinessObjectToLadungstraegerCollection(ltContainer.LtRueck, bo.LadungstraegerAbgang, Ladungstraegertyp.Ladungstraeger, LadungstraegerVerursacher.Lager);
                MergeBusinessObjectToLadungstraegerCollection(ltContainer.LtLief, bo.LadungstraegerZugang, Ladungstraegertyp.Ladungstraeger, LadungstraegerVerursacher.Kunde);

                MergeBusinessObjectToLadungstraegerCollection(ltContainer.LtRueck, bo.LagentrennerAbgang, Ladungstraegertyp.Lagentrenner, LadungstraegerVerursacher.Lager);
                MergeBusinessObjectToLadungstraegerCollection(ltContainer.LtLief, bo.LagentrennerZugang, Ladungstraegertyp.Lagentrenner, LadungstraegerVerursacher.Kunde);
            }
        }

        private void MergeBusinessObjectToLadungstraegerCollection(LadungstraegerCollection ltCollection, DataContainerSet<LadungstraegerErfassungPositionDataContainer> boLadungstraegerSet, Ladungstraegertyp ladungstraegertyp, LadungstraegerVerursacher ladungstraegerVerursacher)
        {
            if (ltCollection == null)
                ltCollection = new LadungstraegerCollection();

            foreach (var boLTItem in boLadungstraegerSet)
            {
                // Rows without a Kennzeichen are skipped before any database lookup.
                if (String.IsNullOrWhiteSpace(boLTItem.Kennzeichen))
                    continue;

                // Each row is reloaded from the stored master data by Kennzeichen and type inside
                // the device's current connection and transaction. Only the edited amount, factor,
                // calculation type and Verursacher are taken from the row.
                var ltaItem = LadungstraegerData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, boLTItem.Kennzeichen, ladungstraegertyp);
                ltaItem.Anzahl = boLTItem.Anzahl;
                ltaItem.AnzahlFaktor = Conversion.ToInt32(boLTItem.Faktor);
                ltaItem.Berechnungsart = (LadungstraegerBerechnungsart)boLTItem.Berechnung;
                ltaItem.Verursacher = (LadungstraegerVerursacher)boLTItem.Verursacher;

                // A row whose Verursacher differs from the side of this set is left out. A row
                // with Verursacher Lager inside a Kunde set reaches neither list, because the
                // Lager call reads a different set.
                if (ltaItem.Verursacher != ladungstraegerVerursacher)
                    continue;

                ltCollection.Add(ltaItem);
            }
        }

        /// <summary>
        /// Returns the account's nonzero loan stock per article, joined with the article master
        /// data and Ladungsträger data of the same Mandant.
        /// </summary>
        public IEnumerable<LadungstraegerErfassungVerleihbestandDataContainer> GetVerleihbestand(string kto)
        {
            // The ReadUncommitted hints read without waiting for locks, so rows from transactions
            // that are not yet committed can appear. DISTINCT drops rows that the joins repeat.
            var sql = @"SELECT DISTINCT abaVerleihbestaende.Artikelnummer AS Artikel," 
            + " ELBELORArtikel.Matchcode," 
            + " abaVerleihbestaende.Bestand," 
            + " ELBELORArtikel.Basismengeneinheit," 
            + " abaLadungstraeger.Ladungstraeger AS Kennzeichen," 
            + " abaLadungstraeger.Bezeichnung," 
            + " abaVerleihbestaende.LetzteBewegung" 
            + " FROM abaVerleihbestaende WITH(ReadUncommitted)" 
            + "    INNER JOIN ELBELORArtikel WITH(ReadUncommitted)" 
            + "       ON(abaVerleihbestaende.Artikelnummer = ELBELORArtikel.Artikelnummer" 
            + "       AND abaVerleihbestaende.Mandant = ELBELORArtikel.Mandant)" 
            + "    INNER JOIN abaLadungstraeger WITH(ReadUncommitted)" 
            + "       ON(abaVerleihbestaende.Artikelnummer = abaLadungstraeger.Artikelnummer" 
            + "       AND abaVerleihbestaende.Mandant = abaLadungstraeger.Mandant)" 
            + " WHERE abaVerleihbestaende.Mandant = @Mandant" 
            + "    AND abaVerleihbestaende.Empfaenger = @Kto" 
            + "    AND abaVerleihbestaende.Bestand <> 0";

            // Mandant and Kto are passed as query parameters rather than placed in the SQL text.
            var verleihbestaende = _mandant.MainDevice.Query<LadungstraegerErfassungVerleihbestandDataContainer>(sql, new { Mandant = _mandant.Id, Kto = kto });
            verleihbestaende.ForEach(p => 
            {
                // A row without a key gets the Base64Encode result of its article number as
                // KeyValue, and a row without a UUID gets a new random GUID as UuidValue.
                p.KeyValue = string.IsNullOrWhiteSpace(p.KeyValue) ? $"{p.Artikel}".Base64Encode() : p.KeyValue;
                p.UuidValue = string.IsNullOrWhiteSpace(p.UuidValue) ? Guid.NewGuid().ToString() : p.UuidValue;
            });
            return verleihbestaende;
        }
        #endregion
    }
}
