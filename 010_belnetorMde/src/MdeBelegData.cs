/*
 * Defines the key and row types for MDE documents (Belege): load carriers, position and document
 * properties, characteristic analyses and scanned positions. It also has one query that reads
 * scanned positions back. MdeBelegKey and its subclasses carry the identifying MachineID,
 * SessionID and MdeBelID. The digits of MdeBelID encode a creation timestamp, which GetCreateDate
 * decodes. The four row classes with a Clone method share the Mandant, MachineID, SessionID and
 * MdeBelID columns. GescanntePositionenData lets Dapper map rows of abaTmpMDEGescanntePositionen
 * onto MdeGescanntePosition by matching column names to property names.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Data;
using System.Runtime.InteropServices;
using Dapper;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
    /// <summary>
    /// Base key for MdeZielBelegKey and MdeBelegAppDesignerKey, so a property added here appears in
    /// both derived keys.
    /// </summary>
    public class MdeBelegKey
    {
        public Int32 SessionID { get; set; }
        public string MachineID { get; set; }
        public Int64 MdeBelID { get; set; }

        public string RowGUID { get; set; }
        public string MdeBelegkennzeichen { get; set; }

        public Int32 ReferenzBelId { get; set; }
        /// <summary>
        /// Both flags start false, so a key built without setting them reports the document as
        /// neither bearbeitet nor verarbeitet.
        /// </summary>
        public bool IstBearbeitet { get; set; } = false;
        public bool IstVerarbeitet { get; set; } = false;

        /// <summary>
        /// Only MachineID, SessionID and MdeBelID are rendered. RowGUID, the flags and any subclass
        /// fields are left out, so two keys that differ only there produce the same string.
        /// </summary>
        public string ToParameterString()
        {
            return String.Format("MachineID:={0}; SessionID:={1}; MdeBelID:={2}", MachineID, SessionID, MdeBelID);
        }

        /// <summary>
        /// Reads the decimal digits of mdeBelId as yyMMddHHmmss followed by milliseconds. Example:
        /// 240315143005123 gives 2024-03-15 14:30:05.123 local time.
        /// </summary>
        public static DateTime GetCreateDate(Int64 mdeBelId)
        {
            string s = mdeBelId.ToString();
            // The century is taken from the current year via DateTime.Now, so the two-digit year
            // from the ID is always placed in the present century.
            int year = int.Parse(DateTime.Now.Year.ToString().Substring(0, 2) + s.ToString().Substring(0, 2));
            int month = int.Parse(s.Substring(2, 2));
            int day = int.Parse(s.Substring(4, 2));
            int hour = int.Parse(s.Substring(6, 2));
            int minute = int.Parse(s.Substring(8, 2));
            int second = int.Parse(s.Substring(10, 2));
            // Everything after the twelfth digit is the millisecond part. An ID with twelve or
            // fewer digits throws here or earlier in Substring or int.Parse, and a millisecond
            // part above 999 makes the DateTime constructor throw.
            int ms = int.Parse(s.Substring(12));

            return new DateTime(year, month, day, hour, minute, second, ms, DateTimeKind.Local);

        }
    }

    /// <summary>
    /// Key for an MDE Rueckmeldung record. Unlike MdeBelegKey it has no SessionID and adds the
    /// referenced document and position IDs.
    /// </summary>
    public class MdeRueckmeldungKey
    {
        public string MachineID { get; set; }
        public Int64 MDERueckmeldungID { get; set; }

        public Int32 ReferenzBelId { get; set; }
        public Int32 ReferenzBelPosID { get; set; }
        /// <summary>
        /// Renders all four properties in the same name:=value; layout that MdeBelegKey uses.
        /// </summary>
        public string ToParameterString()
        {
            return String.Format("MachineID:={0}; MDERueckmeldungID:={1}; ReferenzBelId:={2}; ReferenzBelPosID:={3}", 
                MachineID, MDERueckmeldungID, ReferenzBelId, ReferenzBelPosID);
        }
    }

    /// <summary>
    /// Inherits ToParameterString from MdeBelegKey, which does not include any of the
    /// target-document fields added here.
    /// </summary>
    public class MdeZielBelegKey : MdeBelegKey
    {
        public DateTime Belegdatum { get; set; }
        public string Referenznummer { get; set; }
        public string Referenztyp { get; set; } //ELBELORKopienDef.RefTyp 
        public Int32 BelIdELBELOR { get; set; }
        public string BelegnummerELBELOR { get; set; }
        public Int32 VorgangID { get; set; }
    }

    public class MdeBelegAppDesignerKey : MdeBelegKey
    {
        public TableMode TableMode { get; set; }
    }
    public class MdeBelegLagerbestandKey
    {
        public Int32 ConnId { get; set; }
        public string Artikelnummer { get; set; }
        public Int32 AuspraegungId { get; set; }
        public Int32 LagerplatzId { get; set; }
        public string Charge { get; set; }
        public string Seriennummer { get; set; }
    }

    /// <summary>
    /// Load-carrier row tied to a document by Mandant, MachineID, SessionID and MdeBelID. Anzahl
    /// and Gewicht are nullable, so an unknown value stays null rather than 0.
    /// </summary>
    public class MdeBelegLadungstraeger : UserDefinedFieldEntityBase
	{
        public override string UserDefinedFieldsClassName => "MDE-Beleg-Ladungstraeger";

        public Int32 AenderungsNr { get; set; }
        [SqlIgnoreProperty]
        public Guid RowGuid { get; set; }
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public Int32 SessionID { get; set; }
        public Int64 MdeBelID { get; set; }
        public string Ladungstraeger { get; set; }
        public Int16 Verursacher { get; set; }
        public bool IstHauptLadungstraeger { get; set; }
        public Int32? Anzahl { get; set; }
        public decimal? Gewicht { get; set; }

        /// <summary>
        /// MemberwiseClone copies the properties declared here one by one. Since they are value
        /// types or strings, changing the copy does not alter the original.
        /// </summary>
        internal MdeBelegLadungstraeger Clone()
        {
            return (MdeBelegLadungstraeger)this.MemberwiseClone();
        }
    }

    public class MdeBelegPositionEigenschaft
    {
        public Int32 AenderungsNr { get; set; }
        [SqlIgnoreProperty]
        public Guid RowGuid { get; set; }
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public Int32 SessionID { get; set; }
        public Int64 MdeBelID { get; set; }
        public Int32 MdeBelPosID { get; set; }
        public string Eigenschaft { get; set; }
        public string Wert { get; set; }

        /// <summary>
        /// Shallow copy. Every property is a value type or string, so edits on the copy do not
        /// reach the original.
        /// </summary>
        internal MdeBelegPositionEigenschaft Clone()
        {
            return (MdeBelegPositionEigenschaft)this.MemberwiseClone();
        }
    }

    /// <summary>
    /// Other-Properties (Eigenschaften) WITHOUT position in MdeBelege
    /// </summary>
    public class MdeBelegeEigenschaft
    {
        [SqlIgnoreProperty]
        public Guid RowGuid { get; set; }
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public Int32 SessionID { get; set; }
        public Int64 MdeBelID { get; set; }
        public Int32 AenderungsNr { get; set; }
        public string Eigenschaft { get; set; }
        public string Wert { get; set; }

        internal MdeBelegeEigenschaft Clone()
        {
            return (MdeBelegeEigenschaft)this.MemberwiseClone();
        }
    }

    /// <summary>
    /// One analysis characteristic for a charge line of a document position. Target, tolerance and
    /// actual values are held in three parallel column sets: numeric, text and date.
    /// </summary>
    public class MdeBelegPositionReferenzChAnalyse
    {
        public int AenderungsNr { get; set; }
        [SqlIgnoreProperty]
        public Guid RowGuid { get; set; }
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public Int32 SessionID { get; set; }
        public Int64 MdeBelID { get; set; }
        public Int32 MdeBelPosID { get; set; }
        public Int32 MdeBelPosChID { get; set; }
        public Int32 ReferenzBelPosID { get; set; }
        public Int32 AnalyseID { get; set; }
        public Int32 MerkmalID { get; set; }

        public Int16? Type { get; set; } // => 0=string | 1=fixed | 2=percent | 3=decimal | 4=date

        public decimal? SollwertNum { get; set; }
        public decimal? ToleranzAbsolutMinNum { get; set; }
        public decimal? ToleranzAbsolutMaxNum { get; set; }
        public decimal? IstwertNum { get; set; }

        public string SollwertText { get; set; }
        public string ToleranzAbsolutMinText { get; set; }
        public string ToleranzAbsolutMaxText { get; set; }
        public string IstwertText { get; set; }

        public DateTime? SollwertDate { get; set; }
        public DateTime? ToleranzAbsolutMinDate { get; set; }
        public DateTime? ToleranzAbsolutMaxDate { get; set; }
        public DateTime? IstwertDate { get; set; }

        public string Bemerkungen { get; set; }
        public string Bearbeiter { get; set; }
        public DateTime? Datum { get; set; }
        public string MdeFehler { get; set; }
        public string MdeWarnungen { get; set; }

        public int ReferenzBelPosStID { get; set; }

        /// <summary>
        /// Passing false to Obsolete means code that still uses these four properties compiles with
        /// a warning, not an error.
        /// </summary>
        [System.Obsolete("This property is obsolete. Use SollwertNum instead.", false)]
        public decimal? Sollwert { get; set; }
        [System.Obsolete("This property is obsolete. Use ToleranzAbsolutMinNum instead.", false)]
        public decimal? ToleranzAbsolutMin { get; set; }
        [System.Obsolete("This property is obsolete. Use ToleranzAbsolutMaxNum instead.", false)]
        public decimal? ToleranzAbsolutMax { get; set; }
        [System.Obsolete("This property is obsolete. Use IstwertNum instead.", false)]
        public decimal? Istwert { get; set; }

        /// <summary>
        /// Shallow copy. All members are value types, nullable value types or strings, so the clone
        /// is independent of the original.
        /// </summary>
        internal MdeBelegPositionReferenzChAnalyse Clone()
        {
            return (MdeBelegPositionReferenzChAnalyse)this.MemberwiseClone();
        }
    }
    /// <summary>
    /// Automatic-processing settings for one MdeBelegKennzeichen. Each setting pairs a report with
    /// a printer, for the target document and for three load-carrier cases.
    /// </summary>
    public class AutoVerarbeitenConfigItem
    {
        public string MdeBelegKennzeichen { get; set; }

        public string MdeErfasser { get; set; }     //Mitarbeiter
        // Ziel
        public string MdeZielBericht { get; set; }  // Bericht
        public string MdeZielDrucker { get; set; }  // Drucker
        // Ladungsträger
        public string PalBericht { get; set; }      // Bericht
        public string PalDrucker { get; set; }      // Drucker
        // Ladungsträger-Mischbeladung
        public string PalMischBericht { get; set; } // Bericht
        public string PalMischDrucker { get; set; } // Drucker
        // Ladungsträger-in-Ladungsträger
        public string PalInPalBericht { get; set; } // Bericht
        public string PalInPalDrucker { get; set; } // Drucker

        /// <summary>
        /// Returns true only when both report and printer are non-blank; whitespace-only values
        /// count as missing. The load-carrier pairs have no such check in this class.
        /// </summary>
        public bool PrintZielDefined()
        {
            return !String.IsNullOrWhiteSpace(MdeZielBericht) && !String.IsNullOrWhiteSpace(MdeZielDrucker);
        }
    }

    /// <summary>
    /// Row of abaTmpMDEGescanntePositionen. The SollBeleg fields hold the key that
    /// GetItems4SollBeleg selects on.
    /// </summary>
    public class MdeGescanntePosition
    {
        //Key
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public Int64 MdeBelID { get; set; }
        public Int32 MdeBelPosID { get; set; }

        //Info
        public string SollBelegMachineId { get; set; }
        public Int64 SollBelegMdeBelId { get; set; }
        public Int32 SollBelegMdeBelPosId { get; set; }

        // Collect
        public Int64 Versandeinheit { get; set; }

        //Subkey
        public Int16 BelegJahr { get; set; }
        public string Charge { get; set; }
        public string Artikelnummer { get; set; }

        //Value
        public Decimal? MengeBasis { get; set;}
        public Int32? LagerPlatzId { get; set; }

        //other
        public bool IgnorePos { get; set; }
        public string MdeBelegKennzeichen { get; set; }
        public Int16? Bestandswirkung { get; set; }
        public bool IstLagerUmbuchung { get; set; }
    }

    public static class GescanntePositionenData
    {

        /// <summary>
        /// Returns every scanned position whose SollBeleg key matches, whatever document it was
        /// scanned into, or an empty list. The readuncommitted hint lets rows of uncommitted
        /// transactions be included.
        /// </summary>
        public static List<MdeGescanntePosition> GetItems4SollBeleg(IDbConnection cnn, Int16 manId, string sollMachineId, Int64 sollMdeBelId)
        {
            var sql = @"select * from abaTmpMDEGescanntePositionen with (readuncommitted) where mandant = @mandant and SollBelegMachineId = @sollMachineId and SollBelegMdeBelId = @sollMdeBelId";
            // ToList materialises all rows before returning, so the caller gets a complete list
            // rather than a sequence still tied to the connection.
            return cnn.Query<MdeGescanntePosition>(sql, new { mandant = manId, sollMachineId = sollMachineId, sollMdeBelId = sollMdeBelId }).ToList();
        }
    }

}
