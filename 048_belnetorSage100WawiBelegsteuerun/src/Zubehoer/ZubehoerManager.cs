/*
 * Adds automatic accessory lines to a document for one origin line. The intended order is
 * Validate, then Prepare, then Execute. Prepare loads the links for the origin item and builds or
 * updates one line per automatic link. It also sets abaIgnoreZubehoerRecalc to -1 on the origin,
 * so later Validate calls reject it. Execute inserts the lines that are missing, flags the
 * document and renumbers and recalculates it. Renumber reorders the positions by HandleNew only
 * while that flag is -1.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Wawi.Belegsteuerung.Helper;
using Renlarex.Core.Tools;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Belegsteuerung.Zubehoer
{
    public class ZubehoerManager
    {
        private readonly Mandant _mandant;
        private Beleg _beleg;
        private BelegPosition _position;
        /// <summary>
        /// Filled by Prepare and consumed by Execute.
        /// </summary>
        private List<BelegPosition> _zubehoerPositionen;

        public ZubehoerManager(Mandant mandant, Beleg beleg)
        {
            _mandant = mandant;
            _beleg = beleg;
            _zubehoerPositionen = new List<BelegPosition>();

            // Without a $uuid entry in the document bag, _position stays null and Validate returns
            // false.
            if(!ValidateBelegerfassung())
                return;

            // The origin is the first line whose bag value IsSelected is nonzero. Null results
            // when no line is selected.
            _position = beleg.Positionen.FirstOrDefault(p => p.Bag.ShortValues["IsSelected"] != 0);
        }
        /// <summary>
        /// Takes the origin line directly and skips the $uuid check.
        /// </summary>
        public ZubehoerManager(Mandant mandant, Beleg beleg, BelegPosition position)
        {
            _mandant = mandant;
            _beleg = beleg;
            _zubehoerPositionen = new List<BelegPosition>();
            _position = position;
        }

        public bool Validate()
        {
            // Only the capture mode with value 4100 is handled.
            if ((int)_beleg.Erfassungsart != 4100)
                return false;


            if (_position == null)
                return false;

            if (_position.Positionstyp != Positionstyp.Normal)
                return false;

            if (!ConversionHelper.ToBoolean(_beleg.Belegart.UserProperties(_mandant)["USER_AutoZubehoer"].Value))
                return false;

            if (!BelegManager.CanAddNewPosition(_mandant, _beleg))
                return false;

            // Created with 0 when missing, so the check below always has a value to read.
            if (!_position.GARRITIXProperties.ExistParameter("abaIgnoreZubehoerRecalc"))
                _position.GARRITIXProperties.ShortValues["abaIgnoreZubehoerRecalc"] = 0;

            // -1 is written by Prepare on the origin and on every generated accessory line, so
            // both are skipped on later passes.
            if (_position.GARRITIXProperties.ShortValues["abaIgnoreZubehoerRecalc"] == -1)
                return false;

            //Positionsmenge
            if (_position.Menge == 0)
                return false;

            // Only lines already marked as origin of an accessory group pass.
            if (_position.VKZubehoerKennung != ZubehoerKennung.Gruppe)
                return false;

            return true;
        }
        public bool ValidateBelegerfassung()
        {
            return _beleg.Bag.ExistParameter("$uuid") ? true : false;
        }
        public void Prepare()
        {
            // Needs a non-null _position, so call this only after Validate returned true.
            _position.VKZubehoerAktualisieren = ZubehoerAktualisieren.Ja;
            _position.VKZubehoerKennung = ZubehoerKennung.Gruppe;
            var items = ArtikelZubehoerData.GetZubehoer(_mandant, _position.Artikelnummer, _position.AuspraegungsHandle);

            // Links without Automatisch == -1 are not turned into lines here.
            foreach (var zubehoerArtikel in items.Where(p => p.Automatisch == -1))
            {
                // The origin's VKUrsprungsHandle is passed through to each accessory line, which
                // later ties it back to its origin.
                var zubehoerPosition = GetBelegPosition(zubehoerArtikel, _position.VKUrsprungsHandle, _position.Artikelnummer, _position.Menge, _position.Einzelpreis, _position.Liefertermin);
                _zubehoerPositionen.Add(zubehoerPosition);
            }

            _position.GARRITIXProperties.ShortValues["abaIgnoreZubehoerRecalc"] = -1;
        }
        public void Execute()
        {
            foreach(var zubehoerPosition in _zubehoerPositionen)
            {
                // Lines already present were updated in place by GetBelegPosition, so only new
                // ones are inserted.
                if (!ZubehoerPositionExists(zubehoerPosition.Artikelnummer, zubehoerPosition.AuspraegungsHandle, zubehoerPosition.VKUrsprungsHandle))
                {
                    _beleg.Positionen.AddWithoutNewHandle(zubehoerPosition);
                }
            }

            // The flag that makes Renumber reorder positions later.
            _beleg.GarritixProperties.ShortValues["belnetorErwBelegZubehoerPositionRenumber"] = -1;
            _beleg.Renumber();
            _beleg.Calculate(false);
        }

        public void ResetZubehoerAktualisieren()
        {
            if (!ValidateBelegerfassung())
                return;

            EKBelegErfassungZubehoerHelper.RefreshZubehoer(_mandant, _position);
        }

        private bool ZubehoerPositionExists(string artikelnummer, int auspraegungId, int ursprungshandle)
        {
            return _beleg.Positionen.Any(p => p.Artikelnummer == artikelnummer
                && p.AuspraegungsHandle == auspraegungId
                && p.VKUrsprungsHandle == ursprungshandle);
        }

        /// <summary>
        /// For an accessory that already exists, the existing document line is updated in place
        /// instead of a new line being created. The quantity is set before the price, so GetPreis
        /// looks up the price for the new accessory quantity.
        /// </summary>
        private BelegPosition GetBelegPosition(ArtikelZubehoerItem artZubehoer, int ursprungshandle, string ursprungartikelnummer, decimal ursprungsmenge, decimal ursprungspreis, DateTime liefertermin)
        {
            var zubehoerPosition = new BelegPosition(_beleg);

            if (!ZubehoerPositionExists(artZubehoer.Zubehoernummer, artZubehoer.ZubehoerAuspraegungID.GetValueOrDefault(), ursprungshandle))
            {
                zubehoerPosition.Initialize(Positionstyp.Normal);

                zubehoerPosition.SetArtikel(artZubehoer.Zubehoernummer, artZubehoer.ZubehoerAuspraegungID.GetValueOrDefault());
                zubehoerPosition.Liefertermin = liefertermin;
                zubehoerPosition.VKZubehoerHandle = artZubehoer.ZubehoerID;
                zubehoerPosition.VKZubehoerKennung = ZubehoerKennung.Zubehoer;
                zubehoerPosition.VKUrsprungsHandle = ursprungshandle;
                zubehoerPosition.VKZubehoerartikelZu = ursprungartikelnummer;
                // Numbers the new line after the origin line's Reihenfolge.
                zubehoerPosition.Positionsnummer = _beleg.GetNextPositionnumber(Positionstyp.Normal, _position.Reihenfolge + 1, true);
            }
            else
            {
                zubehoerPosition = _beleg.Positionen.FirstOrDefault(p => p.Artikelnummer == artZubehoer.Zubehoernummer && p.AuspraegungsHandle == artZubehoer.ZubehoerAuspraegungID.GetValueOrDefault() && p.VKUrsprungsHandle == ursprungshandle);
            }
            // The base quantity is derived from the origin quantity and price, and RefreshMenge
            // then updates the dependent quantities.
            zubehoerPosition.MengeBasis = artZubehoer.CalculateMenge(ursprungsmenge, ursprungspreis);
            zubehoerPosition.Einzelpreis = GetPreis(_beleg, zubehoerPosition, artZubehoer);
            zubehoerPosition.IstEinzelpreisManuell = false;
            zubehoerPosition.RefreshMenge();

            // Keeps Validate from treating the accessory line itself as an origin.
            zubehoerPosition.GARRITIXProperties.ShortValues["abaIgnoreZubehoerRecalc"] = -1;
            zubehoerPosition.Calculate();
            return zubehoerPosition;
        }
        private decimal GetPreis(Beleg beleg, BelegPosition position, ArtikelZubehoerItem artZubehoer)
        {
            // These locals start with the line's current values, because GetEKEinzelpreis fills
            // them by ref. Only the price is returned, and the discount and price unit are
            // discarded.
            var preis = position.Einzelpreis;
            var rabatt = position.Rabatt;
            var preiseinheit = position.Preiseinheit;
            var menge = position.MengeBasis;
            switch(artZubehoer.Preisgrundlagen)
            {
                case ZubehoerPreisgrundlagen.Unknown:
                    return position.Einzelpreis;
                case ZubehoerPreisgrundlagen.Manuell:
                    return artZubehoer.ManuellerPreis.GetValueOrDefault();
                case ZubehoerPreisgrundlagen.Preisliste:
                case ZubehoerPreisgrundlagen.Kundenspezifisch:
                    // Price list and customer-specific both use the same lookup, keyed by the
                    // document's A0Konto and the line's base quantity.
                    Preise.GetEKEinzelpreis(_mandant, position.Artikelnummer, position.AuspraegungsHandle, beleg.A0Konto, menge, ref preis, ref rabatt, ref preiseinheit);
                    return preis;
            }
            // Any other value keeps the line's current price.
            return position.Einzelpreis;
        }

        public void Renumber()
        {
            if (!_beleg.GarritixProperties.ExistParameter("belnetorErwBelegZubehoerPositionRenumber"))
                return;

            if (_beleg.GarritixProperties.ShortValues["belnetorErwBelegZubehoerPositionRenumber"] != -1)
                return;

            var positionen = new BelegPositionCollection();
            // Rebuilds the collection ordered by HandleNew with AddWithoutNewHandle, so each line
            // keeps its handle.
            _beleg.Positionen.OrderBy(p => p.HandleNew).ForEach(p => positionen.AddWithoutNewHandle(p));
            _beleg.Positionen = positionen;
        }
    }
}
