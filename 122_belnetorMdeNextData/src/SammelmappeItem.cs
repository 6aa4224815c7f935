/*
 * Holds one entry of a collection folder (Sammelmappe): its client, type, keys, folder number,
 * application, date, user, title, source, document, memo and optional flags.
 */
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public class SammelmappeItem
    {
        public int ID { get; set; }
        public short Mandant { get; set; }
        public short Typ { get; set; }
        public string Schluessel { get; set; }
        public short Mappe { get; set; }
        public string Applikation { get; set; }
        public DateTime Datum { get; set; }
        public string Benutzer { get; set; }
        public string Titel { get; set; }
        public string Quelle { get; set; }
        public string Dokument { get; set; }
        public string Memo { get; set; }
        public short? Optionen { get; set; }
        public string Schluessel2 { get; set; }
    }
}
