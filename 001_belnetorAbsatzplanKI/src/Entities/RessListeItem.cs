/*
 * Represents one resource list line that links an article variant to a resource variant with
 * quantity, conversion factor, unit and list level, and renders it as a delimited line.
 */
using System;

namespace belnetor.AbsatzplanKI.Entities
{
    public class RessListeItem
    {
        public RessListeItem() { }

        public int ID;
        public string Artikelnummer;
        public int AuspraegungIDKopf;
        public string Matchcode;
        public string AuspraegungTextKopf;
        public string Ressourcenummer;
        public string RessAuspraegungID;
        public string RessMatchcode;
        public string AuspraegungTextRessource;
        public decimal Menge;
        public decimal UmrechnungsFaktor;
        public string Lagermengeneinheit;
        public int ResslistenEbene;

        #region ExportLine
        public string ExportLine(string separator)
        {
            // Fields go out in declaration order. Menge and UmrechnungsFaktor are rounded to two
            // decimals with a dot, so a factor of 2 is written as 2.00. RessAuspraegungID is a
            // string here and is written as it is.
            return $"{ID}{separator}" + Artikelnummer + separator + $"{AuspraegungIDKopf}{separator}" + Matchcode + separator + AuspraegungTextKopf + separator + Ressourcenummer + separator + RessAuspraegungID + separator + RessMatchcode + separator + AuspraegungTextRessource + separator + Menge.ToString("0.00").Replace(",", ".") + separator + UmrechnungsFaktor.ToString("0.00").Replace(",", ".") + separator + Lagermengeneinheit + separator + $"{ResslistenEbene}";
        }
        #endregion
    }
}
