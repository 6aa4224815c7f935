/*
 * Loads a print process from ELBELORDruckprozesse2 for a client and type, together with its print
 * documents and each document's active user and computer printer assignments. GetDruckprozess
 * looks a process up by TAN and falls back to the standard process; GetDruckprozessStandard finds
 * the default process for a document code and variant, retrying with code "*". Both then call
 * InitDruckBelege before InitDruckBelegeBenutzer, because the second reads the document list that
 * the first fills. All reads use READUNCOMMITTED.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Integration.Print
{
    /// <summary>
    /// One print process row, with its print documents. Mandant and Typ hold the requested client
    /// and type, because the queries select them from parameters rather than from the stored
    /// columns.
    /// </summary>
    public class DruckProcess
    {
        public int TAN { get; set; }
        public short Mandant { get; set; }
        public short Typ { get; set; }
        public string Bezeichnung { get; set; }
        public string Variante { get; set; }
        /// <summary>
        /// Filled by InitDruckBelege, not by the process query; it starts empty, so callers can
        /// read Count without a null check.
        /// </summary>
        [SqlIgnoreProperty]
        public List<DruckprozesseDruckbelege> Drueckbelege { get; set; } = new List<DruckprozesseDruckbelege>();
    }

    public class DruckProcessData
    {
        public static DruckProcess? GetDruckprozess(Mandant man, DruckProcessTyp typ, int druckprozess, BerichtTyp? berichtTyp = null)
        {
            // Rows of client 0 are shared by all clients, and the ascending sort puts a client-0
            // row ahead of a client-specific row with the same TAN.
            string quest = @"SELECT TAN, @Mandant AS Mandant, @Typ AS Typ, Bezeichnung, Variante FROM ELBELORDruckprozesse2 WITH(ReadUnCommitted) WHERE Mandant IN (0, @Mandant) AND Typ = @Typ AND TAN = @TAN ORDER BY ELBELORDruckprozesse2.Mandant";
            var result = man.MainDevice.QueryFirstOrDefault<DruckProcess>(quest, new
            {
                Mandant = man.Id,
                TAN = druckprozess,
                Typ = (short)typ
            });
            // An unknown TAN falls back to the standard process for document code "*" and variant
            // "*".
            if (result == null) return GetDruckprozessStandard(man, typ, "*", "*", berichtTyp);
            else
            {
                InitDruckBelege(man, result, berichtTyp);
                InitDruckBelegeBenutzer(man, result);
                return result;
            }
        }

        public static DruckProcess? GetDruckprozessStandard(Mandant man, DruckProcessTyp typ, string belegkennzeichen, string druckvariante, BerichtTyp? berichtTyp = null)
        {
            // Only assignments flagged as standard count. A stored NULL variant matches like "*".
            // The descending sorts put the client's own row before client 0, and a variant such as
            // "A" before "*", so the first row is the most specific one.
            string quest = @"select d.TAN, @Mandant AS Mandant, @Typ AS Typ, d.Bezeichnung, d.Variante 
from ELBELORDruckprozesse2 d WITH (ReadUnCommitted) inner join ELBELORDruckprozesseBelegarten2 db  WITH (ReadUnCommitted) on d.TAN = db.DruckprozessTAN 
where d.Mandant in (@Mandant, 0) and d.Typ = @Typ and db.Belegkennzeichen = @Belegkennzeichen and ISNULL(db.istStandard, 0) <> 0 and ISNULL(d.Variante, '*') IN ('*', @Druckvariante) order by d.Mandant desc, d.Variante desc";
            var result = man.MainDevice.QueryFirstOrDefault<DruckProcess>(quest, new
            {
                Mandant = man.Id,
                Belegkennzeichen = belegkennzeichen,
                Typ = (short)typ,
                Druckvariante = druckvariante
            });
            // For example, code "VRE" with no standard process is retried once as "*" with the
            // same variant. A call that already uses "*" stops here, and a null result passes
            // through the init calls unchanged.
            if (result == null &&  belegkennzeichen != "*") return GetDruckprozessStandard(man, typ, "*", druckvariante, berichtTyp);
            else
            {
                InitDruckBelege(man, result, berichtTyp);
                InitDruckBelegeBenutzer(man, result, belegkennzeichen);
                return result;
            }
        }

        /// <summary>
        /// Replaces the process's document list with its ELBELORDruckprozesseDruckbelege2 rows.
        /// When a report type is given, only rows of that type are loaded.
        /// </summary>
        public static void InitDruckBelege(Mandant man, DruckProcess? process, BerichtTyp? berichtTyp = null)
        {
            if (process == null) return;
            string quest = @"select dpd.TAN, dpd.DruckprozessTAN, dpd.Druckindex, dpd.Bemerkung, dpd.BerichtName, dpd.Druckmodus, dpd.Warten, dpd.Exemplare, dpd.IstHauptbeleg, dpd.IstErstesExemplarEinOriginal from ELBELORDruckprozesseDruckbelege2 dpd WITH (ReadUnCommitted) where DruckprozessTAN = @druckprozessTAN";
            if (berichtTyp != null) quest += " and abaBerichtTyp = @berichtTyp";
            process.Drueckbelege = man.MainDevice.Query<DruckprozesseDruckbelege>(quest, new
            {
                druckprozessTAN = process.TAN,
                Mandant = man.Id,
                Typ = process.Typ,
                berichtTyp = berichtTyp
            }).ToList();
        }


        /// <summary>
        /// For each loaded print document, attaches the rows whose printer assignment is active
        /// (-1), or one placeholder row when there are none.
        /// </summary>
        public static void InitDruckBelegeBenutzer(Mandant man, DruckProcess? process, string belegkennzeichen = null)
        {
            if (process == null) return;
            List<string> reports = new List<string>();

            string quest = @"select [TAN], DruckbelegTAN, UserName, ComputerName, Drucker1, Drucker2, Drucker3, Papierschacht1, Papierschacht2, Papierschacht3, MitHintergrundbild from ELBELORDruckprozesseDruckbelegeBenutzer2 with (readuncommitted) where isnull(DruckerzuordnungAktiv, 0) = -1 and DruckbelegTAN in @druckbelegTANs";

			// Report keys are built only for a concrete document code, not for an empty one or one
			// containing "*".
			if (!string.IsNullOrWhiteSpace(belegkennzeichen) && !belegkennzeichen.Contains("*"))
            {
                process.Drueckbelege.ForEach(x =>
                {
                    // Takes the report name before the first dot and strips the purchase or sales
                    // prefix. Type 4000 strips "rptVK", any other type "rptEK". For example,
                    // "rptVKRechnung.rpt" with code "VRE" becomes "Rechnung_VRE".
                    var rep = x.BerichtName.Split('.')[0].Replace(process.Typ == 4000 ? "rptVK" : "rptEK", "");
                    if (rep != null)
						reports.Add(rep+"_"+belegkennzeichen);
				});
            }

			// With no print documents there is nothing to match, so the query is skipped.
			if (process.Drueckbelege.Count == 0) return;
            int[] tans = process.Drueckbelege.Select(x => x.TAN).ToArray();
            var result = man.MainDevice.Query<DruckprozesseDruckbelegeBenutzer>(quest, new
            {
                druckbelegTANs = tans,
				reports = reports,
                Mandant = man.Id
            }).ToList();

            foreach (var bel in process.Drueckbelege)
            {
                // Assignments are matched to their document by DruckbelegTAN.
                bel.Benutzern = result != null ? result.Where(x => x.DruckbelegTAN == bel.TAN).ToList() : null;

                // The placeholder has "*" for user and computer, TAN 9999 and no printers or trays
                // set.
                if (bel.Benutzern == null || bel.Benutzern.Count() == 0) // dann default einfügen
                    bel.Benutzern.Add(new DruckprozesseDruckbelegeBenutzer()
                    {
                        ComputerName = "*",
                        UserName = "*",
                        DruckbelegTAN = bel.TAN,
						TAN = 9999
					});
            }
        }
    }


    /// <summary>
    /// Holds the Belegkennzeichen and IstStandard values that GetDruckprozessStandard joins on
    /// through DruckprozessTAN.
    /// </summary>
    public class DruckprozesseBelegarten
    {
        public int TAN { get; set; }
        public int DruckprozessTAN { get; set; }
        public string Belegkennzeichen { get; set; }
        public bool IstStandard { get; set; }
    }

    /// <summary>
    /// A print document of a process. ExportPdfFileName, abaBerichtTyp and ParameterBag are not in
    /// the InitDruckBelege select, so they keep their defaults after loading. Benutzern is filled
    /// by InitDruckBelegeBenutzer.
    /// </summary>
    public class DruckprozesseDruckbelege
    {
        public int TAN { get; set; }
        public int DruckprozessTAN { get; set; }
        public short Druckindex { get; set; }
        public string Bemerkung { get; set; }
        public string BerichtName { get; set; }
        public short Druckmodus { get; set; }
        public bool Warten { get; set; }
        public short Exemplare { get; set; }
        public bool IstHauptbeleg { get; set; }
        public bool IstErstesExemplarEinOriginal { get; set; }
        public BerichtTyp? abaBerichtTyp { get; set; }
        public string ExportPdfFileName { get; set; }
        public List<DruckprozesseDruckbelegeBenutzer> Benutzern { get; set; } = new List<DruckprozesseDruckbelegeBenutzer>();
        public Renlarex.OfficeLine.Shared.ParameterBag ParameterBag { get; } = new Renlarex.OfficeLine.Shared.ParameterBag();
	}

	/// <summary>
	/// A per-user and per-computer printer assignment for one print document: up to three printers
	/// with their paper trays.
	/// </summary>
	public class DruckprozesseDruckbelegeBenutzer
    {
        public int TAN { get; set; }
        public int DruckbelegTAN { get; set; }
        public string UserName { get; set; }
        public string ComputerName { get; set; }
        public string Drucker1 { get; set; }
        public string Drucker2 { get; set; }
        public string Drucker3 { get; set; }
        public string Papierschacht1 { get; set; }
        public string Papierschacht2 { get; set; }
        public string Papierschacht3 { get; set; }
        public short? MitHintergrundbild { get; set; }
    }
}
