using System;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Artikelschnellerfassung.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Artikelschnellerfassung.Tools;

namespace belnetor.Sage100.Wawi.Artikelschnellerfassung.BusinessLogic
{
    /// <summary>
    /// Takes the history rows of a quick-entry session (ConnID) with an entered quantity into a document as article
    /// positions (the price of the history row when the company takes prices over), delivery date on every position.
    /// </summary>
    public class BelegBuilder
    {
        private readonly Mandant _mandant;

        public BelegBuilder(Mandant mandant)
        {
            _mandant = mandant;
        }

        /// <summary>A new document (already initialised with its document type) gets the account and the session's rows.</summary>
        public void CreateBeleg(Beleg beleg, string kz, string konto, DateTime lieferdatum, int connId, Renlarex.Shared.RealTimeData.Common.ApplicationContext context)
        {
            beleg.SetKonto(konto);
            beleg.Liefertermin = lieferdatum;
            FillBeleg(beleg, connId, lieferdatum);
        }

        public void FillBeleg(Beleg beleg, int connId, DateTime lieferdatum)
        {
            var preis = HistorieHelper.GetManPropUebernahmeEinzelpreis(_mandant);
            foreach (var hp in HistorieData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, connId).Where(p => p.MengeEingabe > 0))
            {
                var pos = new BelegPosition(beleg);
                pos.Initialize(Positionstyp.Artikel);
                pos.SetArtikel(hp.Artikelnummer, hp.AuspraegungID);
                pos.Menge = hp.MengeEingabe;
                pos.RefreshBasismenge(true);
                pos.Liefertermin = lieferdatum;
                if (preis)
                    pos.Einzelpreis = hp.Einzelpreis;
                pos.Calculate();
                beleg.Positionen.Add(pos);
            }
            beleg.Calculate();
        }
    }
}
