/*
 * Holds one row of dalnoViaSperrgruende as read and written by ChargeSperrgrundData, with Dapper
 * mapping columns to these properties by name. Mandant, Artikelnummer, AuspraegungID, Charge and
 * Sperrgrund together form the key used in that class's where clauses.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace belnetor.RENROZO.Chargen
{
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP0026:Remove unnecessary documentation header", Justification = "Generated")]
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP1129:Previously StyleCop0020 DO use object or collection initializers when possible.", Justification = "Generated")]
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP1210:The using directives should be ordered alphabetically by the namespaces.", Justification = "Generated")]
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP1637:File header copyright text should not be blank. Generics are fine", Justification = "Generated")]
    public class ChargeSperrgrundItem { public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public string Charge { get; set; }
        public int Sperrgrund { get; set; }
        public string Bezeichnung { get; set; }
        /// <summary>
        /// ChargeSperrgrundData treats -1 as still blocked and writes 0 on release.
        /// </summary>
        public short IstGesperrt { get; set; }
        public string GesperrtBearbeiter { get; set; }
        public System.DateTime? GesperrtDatum { get; set; }
        public string FreigabeBearbeiter { get; set; }
        /// <summary>
        /// The reset methods set this to the release time together with FreigabeBearbeiter.
        /// </summary>
        public System.DateTime? FreigabeDatum { get; set; }
        public string Massnahme { get; set; }
        public string Kommentar { get; set; }
        public int AuspraegungID { get; set; }
    }
}
