using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data.Item
{
    /// <summary>
    /// Same fields as the table class of the same name in the parent namespace, but without table
    /// or key attributes.
    /// </summary>
    public class PpsArtikelSplitItem
    {
        //
        // Zusammenfassung:
        //     Der Mandant des Artikels.
        public short Mandant { get; set; }
        //
        // Zusammenfassung:
        //     Die Artikelnummer des Quell-Artikels.
        public string ArtikelnummerQuelle { get; set; }
        //
        // Zusammenfassung:
        //     Die Auspraegung-ID des Quell-Artikels.
        public int AuspraegungIDQuelle { get; set; }
        //
        // Zusammenfassung:
        //     Der Index des Split-Artikels.
        public short SplitIndex { get; set; }
        //
        // Zusammenfassung:
        //     Die Artikelnummer welcher an der definierten Position im Datensatz erwartet wird.
        public string ArtikelnummerSplit { get; set; }
        //
        // Zusammenfassung:
        //     Die Auspraegung-ID welche an der definierten Position im Datensatz erwartet
        //     wird.
        public int? AuspraegungIDSplit { get; set; }

    }
}
