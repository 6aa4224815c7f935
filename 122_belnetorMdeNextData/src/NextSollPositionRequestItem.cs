/*
 * Bundles the parameters for requesting the next target position. These are the current document
 * line by client, machine, document and line number; the article with its variant, base quantity,
 * storage place, shipping unit, batch and year; and the referenced target document line with
 * control values. Its identifier fields match those returned in NextSollPositionItem.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;

using Newtonsoft.Json;


namespace belnetor.Mde.Next.Data
{
    public class NextSollPositionRequestItem
    {
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public long MdeBelID { get; set; }
        public int MdeBelPosID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public decimal MengeBasis { get; set; }
        public int LagerPlatzId { get; set; }
        public string SollBelegMachineId { get; set; }
        public long SollBelegMdeBelId { get; set; }
        public int SollBelegMdeBelPosId { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public string Charge { get; set; }
        public short IgnorePos { get; set; }
        public short IgnoreArtikelLager { get; set; }
        public int MdeBelPosStId { get; set; }
        public string MdeErfasser { get; set; }
        public string MdeKennzeichen { get; set; }
        public int MultiPosVorschlag { get; set; }
    }
}
