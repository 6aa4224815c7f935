/*
 * Plain data holder with no logic: document and position IDs, a start date, two resource numbers,
 * and quantity and unit-time values, each next to a total and a percentage share.
 */
using System;

namespace belnetor.Mde
{
    public class MdeRueckmeldungVerteiler
    {
        public int BelId { get; set; }
        public int BelPosId { get; set; }
        public decimal Fertigungmenge { get; set; }
        public DateTime Sollstarttermin { get; set; }
        public decimal FertigungMengeGesamt { get; set; }
        public decimal AnteilProzentMenge { get; set; }
        public string RessourceNummer { get; set; }
        public string RessourceNummerAg { get; set; }
        public decimal SollStueckzeit { get; set; }
        public decimal SollStueckzeitGesamt { get; set; }
        public decimal AnteilProzentStueckzeit { get; set; }
    }
}
