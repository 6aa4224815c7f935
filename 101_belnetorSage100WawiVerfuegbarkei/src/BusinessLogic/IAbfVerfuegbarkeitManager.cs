/*
 * Declares the availability manager for documents. PrepareVerfuegbarkeit and ExecuteVerfuegbarkeit
 * work as a pair of steps on a whole Beleg. Other members work on a single BelegPosition or build
 * an ArtikelStructure. Errors and OneChargePossible are read-only results for callers.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Shared.Data;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using System;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
    public interface IAbfVerfuegbarkeitManager
    {

        /// <summary>
        /// Returns the stock collection type from the Bestand namespace, the same type that
        /// IArtikelbestandData yields.
        /// </summary>
        belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand.ArtikelBestandCollection GetArtikelBestand(Mandant man, BelegPosition belPos);

        /// <summary>
        /// Unlike IArtikelStructureData.GetArtikelStructure, this also takes a location and a
        /// nullable delivery date, so callers may pass null for the date.
        /// </summary>
        ArtikelStructure ArtikelStructure(Mandant man, ArtikelItem artikel, int auspraegungId, string variante, string standort, Nullable<System.DateTime> liefertermin);

        /// <summary>
        /// Vorberechnung Verfübarkeitsprüfung, Liefertermineermittlung und Fixterminabfrage
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        void PrepareVerfuegbarkeit(Mandant man, Beleg beleg);

        /// <summary>
        /// Ausführung Verfübarkeitsprüfung, Liefertermineermittlung und Fixterminabfrage
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        void ExecuteVerfuegbarkeit(Mandant man, Beleg beleg);

        ApplicationStateInfo Errors
        {
            get;
        }

        bool OneChargePossible
        {
            get;
        }

        void ReduceSicherheitsbestand(Mandant man, BelegPosition belPos);
    }
}
