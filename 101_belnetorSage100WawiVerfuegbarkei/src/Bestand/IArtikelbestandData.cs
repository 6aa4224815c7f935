/*
 * Declares a stock data contract for an article structure and a location. Three getters each
 * return an ArtikelBestandCollection: the dispo history, the stock on hand and the safety stock.
 * PrepareArtikelbestand takes those three collections as its inputs and yields one combined
 * collection.
 */
using System;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand
{
    public interface IArtikelbestandData
    {
        ArtikelBestandCollection GetDispoVerlauf(Mandant mandant, ArtikelStructure artikelStructure, Nullable<int> ignoreBelIdRefBeleg, string standort);
        /// <summary>
        /// Unlike the other two getters, this one takes a bool flag and no nullable document id.
        /// </summary>
        ArtikelBestandCollection GetLagerbestand(Mandant mandant, ArtikelStructure artikelStructure, bool ocDate, string kunde, string standort);
        ArtikelBestandCollection GetSicherheitsbestand(Mandant mandant, ArtikelStructure artikelStructure, string kunde, string belegkennzeichen, Nullable<int> ignoreBelIdRefBeleg, string standort);
        ArtikelBestandCollection PrepareArtikelbestand(ArtikelBestandCollection dispoVerlauf, ArtikelBestandCollection lagerbestand, ArtikelBestandCollection sicherheitsbestand);
    }
}
