/*
 * Picks the provider that computes an article variant's stock time line for a Mandant and runs the
 * calculation through it. The private GetBestand reads a Mandant property holding a type name and
 * hands it to CreateBestandEngine, which builds that type by reflection. If the result is null,
 * GetBestand falls back to ArtikelbestandData. The public GetBestand then calls GetDispoVerlauf,
 * GetLagerbestand and GetSicherheitsbestand and passes all three results to PrepareArtikelbestand,
 * which combines them.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand
{
    public static class ArtikelBestandFactory
    {
        public static ArtikelBestandCollection GetBestand(Mandant mandant, Entities.ArtikelStructure artikelStructure, int? ignoreBelIdRefBeleg, bool ocDate,
            string kunde, string belegkennzeichen, string standort)
        {
            var b = GetBestand(mandant);
            if (b == null)
                throw new OfficeLineException(25020, "Kein Provider zur Ermittlung der Artikelbestände verfügbar");
            var dispoVerlauf = b.GetDispoVerlauf(mandant, artikelStructure, ignoreBelIdRefBeleg, standort);
            var lagerbestand = b.GetLagerbestand(mandant, artikelStructure, ocDate, kunde, standort);
            var sicherheitsbestand = b.GetSicherheitsbestand(mandant, artikelStructure, kunde, belegkennzeichen, ignoreBelIdRefBeleg, standort);
            return b.PrepareArtikelbestand(dispoVerlauf, lagerbestand, sicherheitsbestand);
        }

        private static IArtikelbestandData GetBestand(Mandant mandant)
        {
            // The property is read with a null default and converted to a string, so an unset
            // property reaches CreateBestandEngine as null or blank and yields the default
            // provider.
            var eng = Renlarex.Core.Tools.ConversionHelper.ToString(
                MandantPropertyManager.GetValue(mandant.MainDevice.RealConnection(),
                    mandant.MainDevice.RealTransaction(), mandant.Id,
                    250204199,
                    (string)null));
            var cust = CreateBestandEngine(eng);
            if (cust != null)
                return cust;
            return new ArtikelbestandData();
        }

        public static IArtikelbestandData CreateBestandEngine(string assembly)
        {
            if (String.IsNullOrWhiteSpace(assembly))
                return null;
            // Creation errors and objects of the wrong type both end in the catch, which logs a
            // warning and returns null, so a bad setting falls back to the default provider
            // instead of failing the call.
            try
            {
                var calculator = ReflectionHelper.Create(assembly);
                if (!(calculator is IArtikelbestandData c))
                    throw new ArgumentException($"'{assembly}' does not implement interface IArtikelbestandData");
                return c;
            }
            catch (Exception e)
            {
                TraceLog.LogWarning(e.Message);
                return default;
            }
        }
    }
}
