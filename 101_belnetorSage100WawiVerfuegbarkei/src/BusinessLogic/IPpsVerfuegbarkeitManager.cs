using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Shared.Data;
using System;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
    /// <summary>
    /// Availability check and delivery date calculation for components of production orders.
    /// </summary>
    public interface IPpsVerfuegbarkeitManager
    {
        /// <summary>
        /// Takes the document as well as the line, unlike the sales manager, which takes the line
        /// alone.
        /// </summary>
        belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand.ArtikelBestandCollection GetArtikelBestandCollection(Mandant man, Beleg beleg, BelegPosition belPos);

        ArtikelStructure ArtikelStructure(Mandant man, ArtikelItem artikel, int auspraegungId, string variante, string standort, Nullable<DateTime> liefertermin);

        /// <summary>
        /// Vorberechnung Verfübarkeitsprüfung und Liefertermineermittlung für Komponenten im Fertigungsauftrag
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        void PrepareVerfuegbarkeit(Mandant man, Beleg beleg);

        /// <summary>
        /// Ausführung Verfübarkeitsprüfung und Liefertermineermittlung für Komponenten im Fertigungsauftrag
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        void ExecuteVerfuegbarkeit(Mandant man, Beleg beleg);

        /// <summary>
        /// Collects messages from prepare and execute.
        /// </summary>
        ApplicationStateInfo Errors
        {
            get;
        }

    }
}
