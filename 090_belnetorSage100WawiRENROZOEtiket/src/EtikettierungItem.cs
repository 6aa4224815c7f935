#region Using

using System;
using System.Collections.Generic;

using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Wawi.BelegEngine;

using belnetor.Sage100.Wawi.RENROZO.Paletten;
#endregion

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung
{
    /// <summary>
    /// hält die Artikelpositionen eines Belegs und das Etikettierungsstatus
    /// </summary>
    public class EtikettierungItem
    {
        public int BelId { get; set; }
        public int BelPosId { get; set; }
        [SqlIgnoreProperty]
        public ArtikelItem ArtikelItem { get; internal set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Matchcode { get; set; }
        public int PlatzID { get; set; }
        /// <summary>
        /// Fertigungs- bzw. Rueckmeldungsmenge (Grundmenge)
        /// </summary>
        public decimal Fertigungmenge { get; set; }
        /// <summary>
        /// im System gebuchte Istmenge (Grundmenge)
        /// </summary>
        public decimal Istmenge { get; set; }
        /// <summary>
        /// errechnete verbleibende Restmenge (Grundmenge)
        /// </summary>
        [SqlIgnoreProperty]
        public decimal Restmenge { get { return this.Fertigungmenge - this.Istmenge; } }

        public EtikettierungStatus Status { get; set; }

        /// <summary>
        /// eingegebene Arbeitsplatznummer (kommt aus der Etikettieren-Oberfläche)
        /// </summary>
        public string Arbeitsplatz { get; set; }

        /// <summary>
        /// eingegebene Chargenbezeichnung (kommt aus der Etikettieren-Oberfläche)
        /// </summary>
        public string Charge { get; set; }

        /// <summary>
        /// eingegebene Seriennummer(n) getrennt mit ;
        /// </summary>
        public string Seriennummer { get; set; }


        /// <summary>
        /// gewählter LabelPrinter
        /// </summary>
        public string Printer { get; set; }

        /// <summary>
        /// gewählter Report/Etikett
        /// </summary>
        public string Report { get; set; }

        public string Ladungstraeger { get; set; }


        public short AnzahlEtiketten { get; set; }

        public short DezimalstellenVE { get; set; }

        public decimal MengeHandelseinheitenVE { get; set; }
        public ArtikelMengenart MengenArtHandelseinheitenVE { get; set; }

        [SqlIgnoreProperty]
        public decimal MengeVE { get; set; }

        /// <summary>
        /// Primaerschluessel der Versandeinheit fuer die eine Versandeinheit Etikett/Belege/Lagerbuchungen erstellt werden sollen
        /// </summary>
        [SqlIgnoreProperty]
        public long Versandeinheit { get; set; }

        /// <summary>
        /// Belegjahr gehört zur Versandeinheit (wenn es eine gibt)
        /// </summary>
        [SqlIgnoreProperty]
        public short Belegjahr { get; set; }

        /// <summary>
        /// Each read splits Seriennummer again and returns a new list, so adding to or removing
        /// from the result never changes Seriennummer.
        /// </summary>
        [SqlIgnoreProperty]
        public List<string> Seriennummern
        {
            get
            {
                List<string> sn = new List<string>();

                // Null or empty input gives an empty list, never null.
                if (string.IsNullOrEmpty(Seriennummer))
                    return sn;
                else
                {
                    // RemoveEmptyEntries drops empty parts, so "A;;B;" gives A and B. Parts are
                    // not trimmed, and duplicates are kept.
                    string[] arr = this.Seriennummer.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                    sn.AddRange(arr);
                    return sn;
                }
            }
        }

        /// <summary>
        /// Joins the shipping unit and document year, e.g. 4711 and 24 give "4711:24". Without a
        /// shipping unit both values stay 0 and the key is "0:0".
        /// </summary>
        [SqlIgnoreProperty]
        public string VersandeinheitKey { get { return string.Format("{0}:{1}", this.Versandeinheit, this.Belegjahr); } }

        public EtikettierungItem Clone()
        {
            // Shallow copy: reference-type members such as ArtikelItem are shared between the
            // original and the clone, so changing that object through one also changes it for the
            // other.
            return (EtikettierungItem)this.MemberwiseClone();
        }
    }
}
