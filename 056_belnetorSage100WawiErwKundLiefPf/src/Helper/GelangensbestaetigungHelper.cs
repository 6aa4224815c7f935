/*
 * Builds the data for a Gelangensbestaetigung for one account and date range and writes it through
 * GelangensbestaetigungData. Prepare must run and return true before Execute. Prepare loads the
 * positions, formats invoice and delivery note numbers, and fills the account match code, address
 * and the formatted recipient and sender texts into the item that Execute inserts. A
 * missing-positions case becomes a warning in the shared ApplicationStateInfo; other exceptions
 * reach the caller.
 */
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper
{
    public class GelangensbestaetigungHelper
    {
        private Mandant _mandant;
        private string _kto;
        private DateTime _datumVon;
        private DateTime _datumBis;
        private bool _mitChargen;
        private bool _mitSeriennummern;
        private Konstanten.GelangensbestaetigungModus _modus;
        private Entities.GelangensbestaetigungItem _gelangensbestaetigung;

        private ApplicationStateInfo _errors;
        public ApplicationStateInfo Errors => _errors;
        public GelangensbestaetigungHelper(Mandant mandant, string kto, DateTime datumVon, DateTime datumBis, bool mitChargen, bool mitSeriennummern, Konstanten.GelangensbestaetigungModus modus, ApplicationStateInfo errors)
        {
            _mandant = mandant;
            _kto = kto;
            _datumVon = datumVon;
            _datumBis = datumBis;
            _mitChargen = mitChargen;
            _mitSeriennummern = mitSeriennummern;
            _modus = modus;
            _errors = errors;

            // Without a passed collection, the helper keeps its own, readable through Errors.
            if(_errors == null)
                _errors = new ApplicationStateInfo();
        }
        
        public bool Prepare()
        {
            try
            {
                _gelangensbestaetigung = new Entities.GelangensbestaetigungItem(_mandant, _kto, _datumVon, _datumBis);
                _gelangensbestaetigung.Positionen = GelangensbestaetigungData.Get(_mandant, _kto, _datumVon, _datumBis, _mitChargen, _mitSeriennummern, _modus);

                // No positions yields warning 25020 and false, leaving the item without address
                // data; Execute after this would insert an item without addresses.
                if(_gelangensbestaetigung.Positionen.Count == 0)
                {
                    _errors.AppendWarning(25020, "Keine zu Druckenden Belege(Positionen) vorhanden.");
                    return false;
                }
                    


                foreach(var item in _gelangensbestaetigung.Positionen)
                {
                    // FormatBelegnummer takes year and number by ref, so both are reloaded from
                    // the item before the delivery note call; the year is converted to Int16 for
                    // that call.
                    short year = Renlarex.Core.Tools.ConversionHelper.ToInt16(item.RechnungBelegjahr);
                    int no = item.RechnungBelegnummer;
                    item.RechnungBelegnummerFormatiert = _mandant.WawiMethods.FormatBelegnummer(ref year, ref no);

                    year = Renlarex.Core.Tools.ConversionHelper.ToInt16(item.LieferscheinBelegjahr);
                    no = item.LieferscheinBelegnummer;
                    item.LieferscheinBelegnummerFormatiert = _mandant.WawiMethods.FormatBelegnummer(ref year, ref no);
                }
                

                var ktoItem = _mandant.MainDevice.Entities.Kontokorrent.GetItem(_kto, _mandant.Id);
                var ktoAdrItem = _mandant.MainDevice.Entities.Adressen.GetItem(ktoItem.AdresseValue, _mandant.Id);

                _gelangensbestaetigung.KtoMatchcode = ktoItem.Matchcode;
                _gelangensbestaetigung.Adresse = ktoAdrItem.Adresse;
                // Both address texts use format 8 of the Mandant's address formatter.
                _gelangensbestaetigung.Anschrift = _mandant.AdressManager.AdressFormatter.Format((short)8, ktoAdrItem, true);

                // The sender address is the Adresse of the ELBELORAdressenverweise row with
                // Kategorie 1 and Verweis 'Mandant' for this Mandant id.
                var idMandantAdresse = _mandant.MainDevice.GenericConnection.Lookup.GetInt32("Adresse", "ELBELORAdressenverweise WITH(READUNCOMMITTED)", $"Mandant = {_mandant.Id} AND Kategorie = 1 AND Verweis = 'Mandant'");

                var mandantAdrItem = _mandant.MainDevice.Entities.Adressen.GetItem(idMandantAdresse, _mandant.Id);
                _gelangensbestaetigung.Absender = _mandant.AdressManager.AdressFormatter.Format((short)8, mandantAdrItem, true);

                return true;
            }
            catch(Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Requires a successful Prepare; returns the Id of the item after
        /// GelangensbestaetigungData.Insert has written it.
        /// </summary>
        public int Execute()
        {
            try
            {
                GelangensbestaetigungData.Insert(_mandant, _gelangensbestaetigung);
                return _gelangensbestaetigung.Id;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
    }
}
