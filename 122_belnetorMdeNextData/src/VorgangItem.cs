/*
 * Holds one sales transaction (Vorgang) with its first address, shipping data and positions.
 * VorgangPositionItem carries the ordered, delivered, returned and calculated quantities for each
 * position.
 */
using System.Collections.Generic;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public class VorgangItem
    {
        
        public int VorID { get; set; }
        public short Mandant { get; set; }
        public string Matchcode { get; set; }
        public string Empfaenger { get; set; }
        public bool GGErfuellt {get;set;}
        public string KtoMatchcode { get; set; }
        public string Memo { get; set; }
        public int? A1AdressNr { get; set; }
        public string A1Anrede { get; set; }
        public string A1Name1 { get; set; }
        public string A1Name2 { get; set; }
        public string A1Zusatz { get; set; }
        public string A1Strasse { get; set; }
        public string A1PLZ { get; set; }
        public string A1Ort { get; set; }
        public string A1Land { get; set; }
        public string Versandart { get; set; }
        public string Lieferbedingung  { get; set; }
        public string Projektnummer { get; set; }
        
        
        [SqlIgnoreProperty]
        public bool ShowVorgang => VorID > 0;
        
        [SqlIgnoreProperty]
        public string VorgangIdCaption => $"Vorgang {VorID}";
        
        [SqlIgnoreProperty]
        public List<VorgangPositionItem> Positionen { get; set; } = new List<VorgangPositionItem>();
        
    }

    /// <summary>
    /// The GG fields hold the ordered, delivered, returned and calculated quantities plus a
    /// fulfilled flag for one position.
    /// </summary>
    public class VorgangPositionItem
    {
        public int VorPosID { get; set; }
        public short Mandant { get; set; }
        public short PosType { get; set; }
        public int? VorID { get; set; }
        public string Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        public bool GGErfuellt { get; set; }
        public decimal? GGBestellt { get; set; }
        public decimal? GGGeliefert { get; set; }
        public decimal? GGRetour { get; set; }
        
        public decimal? GGBerechnet {
            get;
            set;
        }
    }
}
