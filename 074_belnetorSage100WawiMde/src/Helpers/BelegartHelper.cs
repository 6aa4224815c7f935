/*
 * Maps an MDE document type to its stock effect (Lagerwirkung) and splits MDE command strings into
 * name/value pairs. GetLagerwirkung chooses a branch from the type's flags. It looks up the
 * purchase, sales or stock-movement type for the Mandant and reduces that type to one of four
 * Lagerwirkung values. The PPS branch uses a fixed key table instead of a lookup, and a failed
 * lookup throws an OfficeLineException naming the key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Core.Tools;
using Lagerwirkung = belnetor.Shared.Lagerwirkung;

namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    /// <summary>
    /// Helper der MDE Belegart
    /// </summary>
    public static class BelegartHelper
    {
        /// <summary>
        /// Liefert die Befehle
        /// </summary>
        /// <param name="command">Befehl</param>
        /// <returns></returns>
        public static IDictionary<string, string> ParseMdeCommandParameter(string command)
        {
            // Always returns a dictionary, which is empty when the command is null or empty, so
            // callers can look up keys without a null check.
            IDictionary<string, string> commands = new Dictionary<string, string>();

            if (string.IsNullOrEmpty(command))
                return commands;

            short count = Convert.ToInt16(Expression.Count(command, ";"));

            // Segments are read by 1-based index up to the count of ';' separators found in the
            // command. Blank segments and segments without ':=' are skipped.
            for (short i = 1; i <= count; i++)
            {
                string v = Expression.Parse(command, i, ";").Trim();

                if (string.IsNullOrWhiteSpace(v) || !v.Contains(":="))
                    continue;

                // The name is the text before the last ':=', so 'Lager := A1' gives 'Lager ' and,
                // after trimming, 'Lager'. A segment such as 'a:=b:=c' yields the name 'a:=b'.
                string name = v.Left(v.LastIndexOf(":=", StringComparison.InvariantCultureIgnoreCase));

                if (string.IsNullOrWhiteSpace(name))
                    continue;

                name = name.Trim();

                // Dictionary.Add throws an ArgumentException when the same name appears twice in
                // one command.
                commands.Add(name, Expression.GetParameter(v, name));
            }

            return commands;
        }

        /// <summary>
        /// Liefert die Wirkung des Lagers für eine eine best. Belegart
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belegart"></param>
        /// <param name="datum"></param>
        /// <param name="zielBelegkennzeichen"></param>
        /// <returns></returns>
        public static Lagerwirkung GetLagerwirkung(Mandant man, MdeBelegart belegart, DateTime datum, string zielBelegkennzeichen = null)
        {
            // A target key passed by the caller overrides the type's standard key in every branch
            // below.
            string sagebelegart = zielBelegkennzeichen ?? belegart.StandardBelegartKennzeichen;

            // The checks run in this order and the first matching flag wins, so a type flagged as
            // both purchase and sales is treated as purchase. Commissioning always reports
            // Umbuchung without any lookup, and a type that matches no flag reports
            // BestandUnveraendert.
            if (belegart.IstEKBeleg)
                return GetEK(man, sagebelegart);
            if (belegart.IstVKBeleg)
                return GetVK(man, sagebelegart);
            if (belegart.IstLagerbewegung || belegart.IstLagerumbuchung)
                return GetLager(man, sagebelegart, datum);
            if (belegart.IstKommissionierung)
                return Lagerwirkung.Umbuchung;
            if (belegart.IstPPS)
                return GetPpsRm(sagebelegart);
                    
            return Lagerwirkung.BestandUnveraendert;
        }

        /// <summary>
        /// Liefert die Lagerwirkung für eine VK/EK Belegart
        /// </summary>
        /// <param name="belegart"></param>
        /// <returns></returns>
        private static Lagerwirkung GetAbf(Belegart belegart)
        {
            if (belegart == null)
                throw new OfficeLineException("Einkaufs-/Verkaufsbelegart nicht gefunden.");

            // LagerbuchungWirkung -1 maps to Abgangsbuchung and +1 maps to Zugangsbuchung. A value
            // of 0 or any other value leaves stock unchanged.
            if (belegart.LagerbuchungWirkung == -1)
                return Lagerwirkung.Abgangsbuchung;

            if (belegart.LagerbuchungWirkung == +1)
                return Lagerwirkung.Zugangsbuchung;

            return Lagerwirkung.BestandUnveraendert;
        }

        /// <summary>
        /// Ermittelt die Verkaufsbelegart
        /// </summary>
        /// <param name="man"></param>
        /// <param name="kennzeichen"></param>
        /// <returns></returns>
        private static Lagerwirkung GetVK(Mandant man, string kennzeichen)
        {
            Belegarten belegarten = new Belegarten();
            Belegart b = belegarten.Belegart(man, Erfassungsart.Verkauf, kennzeichen);

            // A missing sales type throws here, with the key in the message, before GetAbf is
            // reached.
            if (b == null)
                throw new OfficeLineException($"Verkaufsbelegart {kennzeichen} nicht gefunden.");

            return GetAbf(b);
        }

        /// <summary>
        /// Ermittelt die Einkaufsbelegart
        /// </summary>
        /// <param name="man"></param>
        /// <param name="kennzeichen"></param>
        /// <returns></returns>
        private static Lagerwirkung GetEK(Mandant man, string kennzeichen)
        {
            Belegarten belegarten = new Belegarten();
            Belegart b = belegarten.Belegart(man, Erfassungsart.Einkauf, kennzeichen);

            // A missing purchase type throws here, with the key in the message, before GetAbf is
            // reached.
            if (b == null)
                throw new OfficeLineException($"Einkaufsbelegart {kennzeichen} nicht gefunden.");

            return GetAbf(b);
        }


        /// <summary>
        /// Ermittelt RM Wirkung der PPS Belegart
        /// </summary>
        /// <param name="kennzeichen">Sage-Belegart Kennzeichen</param>
        /// <returns></returns>
        private static Lagerwirkung GetPpsRm(string kennzeichen)
        {
            // The switch compares the key case-sensitively, so a listed key in other casing, or
            // any unlisted key, falls to BestandUnveraendert.
            switch (kennzeichen)
            {
                case "FM":
                    return Lagerwirkung.Zugangsbuchung;
                case "MA":
                    return Lagerwirkung.Abgangsbuchung;
                case "VS":
                    return Lagerwirkung.Zugangsbuchung;
                case "GF1":
                    return Lagerwirkung.Zugangsbuchung;
                case "GF2":
                    return Lagerwirkung.Zugangsbuchung;
                default:
                    return Lagerwirkung.BestandUnveraendert;
            }
        }

        /// <summary>
        /// Ermittelt die Lagerbelegart
        /// </summary>
        /// <param name="man"></param>
        /// <param name="kennzeichen"></param>
        /// <param name="datum"></param>
        /// <returns></returns>
        private static Lagerwirkung GetLager(Mandant man, string kennzeichen, DateTime datum)
        {
            // The movement type is resolved for the Mandant and the given date. An empty
            // Bewegungsart after assignment counts as not found, which also covers an empty key.
            Lagerbewegungsart b = new Lagerbewegungsart(man, datum) { Bewegungsart = kennzeichen };
            if (string.IsNullOrEmpty(b.Bewegungsart))
                throw new OfficeLineException($"Lagerbewegungsart {kennzeichen} nicht gefunden.");

            // Umbuchung is tested first, so a movement type that is also flagged as outgoing or
            // incoming still reports Umbuchung. A type with none of the three flags reports
            // BestandUnveraendert.
            if (b.IstUmbuchung)
                return Lagerwirkung.Umbuchung;

            if (b.IstAbgang)
                return Lagerwirkung.Abgangsbuchung;

            if (b.IstZugang)
                return Lagerwirkung.Zugangsbuchung;

            return Lagerwirkung.BestandUnveraendert;
        }
    }
}
