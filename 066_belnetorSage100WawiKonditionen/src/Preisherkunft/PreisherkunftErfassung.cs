using System;
using System.Collections.ObjectModel;
using System.Xml.Serialization;
using Newtonsoft.Json;
using Renlarex.OfficeLine.Shared;

// ReSharper disable All

namespace belnetor.Sage100.Wawi.Konditionen.Preisherkunft
{
    /// <summary>
    ///     Klasse zur Auswertung von Konditionen als Preisherkunft.
    /// </summary>
    public class PreisherkunftErfassung
    {
        /// <summary>
        /// Null-checked lazily by Bag, so a value lost on deserialisation is recreated on first
        /// access.
        /// </summary>
        private ParameterBag _bag;

        private PreisherkunftList _preisherkunftCollection;

        /// <summary>
        ///     Standardkonstruktor
        /// </summary>
        public PreisherkunftErfassung()
        {
            _bag = new ParameterBag();
            _preisherkunftCollection = new PreisherkunftList();
        }

        /// <summary>
        ///     Generischer Parameter-Bag.
        /// </summary>
        public ParameterBag Bag { get => _bag ?? (_bag = new ParameterBag()); }

        /// <summary>
        ///     Kurzbezeichnung des Belegs.
        /// </summary>
        public string Beleg { get; set; }

        /// <summary>
        ///     Nettobetrag
        /// </summary>
        public decimal Betrag { get; set; }

        /// <summary>
        ///     Menge
        /// </summary>
        public decimal Menge { get; set; }

        /// <summary>
        ///     Nachkommastelen für Menge.
        /// </summary>
        public short MengeNks { get; set; }

        /// <summary>
        ///     Gibt an ob im Ergebnis-Dokument die Positionsinformationen enthalten sind.
        /// </summary>
        public bool MitPosInfo { get; set; }

        /// <summary>
        ///     Laufende Pos-Nr.
        /// </summary>
        public string Position { get; set; }

        /// <summary>
        ///     Fremdwährung.
        /// </summary>
        public string Wkz { get; set; }

        /// <summary>
        ///     Hinweistext.
        /// </summary>
        public string HinweisText { get; set; }

        /// <summary>
        ///     Nur Ansicht, keine Erfassung.
        /// </summary>
        public bool NurLesen { get; set; }

        /// <summary>
        /// Carries the item list as JSON text for loading; this class does not fill or read it.
        /// </summary>
        public string PreisherkunftListLoadJson { get; set; }

        /// <summary>
        /// Counterpart for the list as JSON text on saving; likewise not read or written here.
        /// </summary>
        public string PreisherkunftListSaveJson { get; set; }

        /// <summary>
        ///     Collection des Ergebnis
        /// </summary>
        public PreisherkunftList PreisherkunftCollection
        {
            get => _preisherkunftCollection;
            // The setter accepts null, after which the collection getter returns null.
            set => _preisherkunftCollection = value;
        }

        /// <summary>
        ///     Zeistempel des Belegs, dieser wird verwendet um zu entscheiden ob der Beleg z.Z. editiert wird.
        /// </summary>
        public byte[] Timestamp { get; set; }
    }

    [Obsolete("Nur für altes Access Formular, nach Umstellung entfernen.")]
    public class PreisherkunftListAccess : KeyedCollection<string, PreisherkunftItemAccess>
    {
        /// <summary>
        /// Counts only within this instance; keys start at "#1" and are unique only inside one
        /// collection.
        /// </summary>
        private int _lastIdex = 0;

        /// <summary>
        /// Items without a key are given one and it is written back to the item, so the key stays
        /// stable on a later lookup.
        /// </summary>
        protected override string GetKeyForItem(PreisherkunftItemAccess item)
        {
            if (!String.IsNullOrWhiteSpace(item.CollectionKey))
            {
                return item.CollectionKey;
            }

            // Increments only for items without a key, so numbers may skip values already taken by
            // items that brought their own.
            _lastIdex++;
            item.CollectionKey = string.Format("#{0}", _lastIdex);
            return item.CollectionKey;
        }
    }

    /// <summary>
    ///     Collection des Ergebnis.
    /// </summary>
    public class PreisherkunftList : KeyedCollection<string, PreisherkunftItem>
    {
        /// <summary>
        /// Items without a key get a new GUID, written back to the item so the collection key and
        /// the item's key match.
        /// </summary>
        protected override string GetKeyForItem(PreisherkunftItem item)
        {
            if (!String.IsNullOrWhiteSpace(item.CollectionKey))
            {
                return item.CollectionKey;
            }

            item.CollectionKey = Guid.NewGuid().ToString();
            return item.CollectionKey;
        }
    }
}
