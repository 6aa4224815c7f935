using System;
using System.Linq;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{
    /// <summary>
    /// Artikel-Analysenmerkmal (mit Kontoklasse oder Kontonummer) in Wawi
    /// </summary>
    public class ArtikelAnalysenMerkmaleKtoItem : belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleKtoItem
    {
        private ParameterBag _bag;

        public ArtikelAnalysenMerkmaleKtoItem()
        {
            _bag = new ParameterBag();
        }

        /// <summary>
        /// The constructor chains to this() first, so the bag exists before the base item's public
        /// properties are copied over.
        /// </summary>
        public ArtikelAnalysenMerkmaleKtoItem(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleKtoItem baseItem) : this()
        {
            // set all public properties of the baseItem to the instance of the inheriting class
            ReflectionHelper.CopyProperties(baseItem, this);
        }

        /// <summary>
        /// If the field is null, a new bag is created here, so callers never get null. The
        /// attribute keeps the bag out of SQL mapping.
        /// </summary>
        [SqlIgnoreProperty]
        public ParameterBag Bag => _bag ?? (_bag = new ParameterBag());

        /// <summary>
        /// MemberwiseClone shares the Bag and all other references with the original, so only
        /// AnalysenMerkmal gets its own copy. Edits to the clone's characteristic do not reach this
        /// item, but Bag contents are still shared.
        /// </summary>
        public new ArtikelAnalysenMerkmaleKtoItem Clone()
        {
            var clone = (ArtikelAnalysenMerkmaleKtoItem)MemberwiseClone();
            if (AnalysenMerkmal != null)
                clone.AnalysenMerkmal = AnalysenMerkmal.Clone();
            else
                clone.AnalysenMerkmal = null;
            return clone;
        }
    }

    /// <summary>
    /// Artikel-Analysenmerkmal (mit Kontoklasse oder Kontonummer) in Wawi.  <br />
    /// 2 Anwendungsgebiete: Konfigurationsdatei Auftragsbelegerfassung (WawiAuApp.xml) und WawiArtikelNeuanlage (WawiArtikelNeuanlage.xml.Template / WawiArtikelNeuanlage.xml)
    /// </summary>
    public class ArtikelAnalysenMerkmaleKtoItemAbf : ArtikelAnalysenMerkmaleKtoItem
    {
        public ArtikelAnalysenMerkmaleKtoItemAbf()
        {
            // A new item starts in master-data scope. The collection and parameterless
            // constructors rely on this default.
            AbfBereich = ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm; //Default
        }

        //Konstruktor durch Artikel-Analysenmerkmal (aus belnetor Rahmenlösung Chargen) => set all public properties
        public ArtikelAnalysenMerkmaleKtoItemAbf(ArtikelAnalysenMerkmaleKtoItem baseItem) : this()
        {
            // set all public properties of the baseItem to the instance of the inheriting class
            ReflectionHelper.CopyProperties(baseItem, this);
        }

        //Eindeutiger Schlüssel mit Merkmal-ID und Abfrage-ID
        [SqlIgnoreProperty]
        public string CollectionKey { get; set; }

        [SqlColumnNameProperty("BelPosID")]
        public int BelPosId { get; set; }

        [SqlColumnNameProperty("StID")]
        public int StId { get; set; }

        [SqlIgnoreProperty]
        public ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich AbfBereich { get; set; }

        /// <summary>
        /// This switches scope between master data and document line. Each scope keeps only its own
        /// keys: master data zeroes BelPosId and StId, the other scope zeroes ID. Setting the same
        /// scope again returns early, so no key is cleared.
        /// </summary>
        public void SetAbfBereich(ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich abfBereichNeu)
        {
            if (Equals(abfBereichNeu,AbfBereich))
                return;
            AbfBereich = abfBereichNeu;

            if (AbfBereich == ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm)
            {
                BelPosId = 0; //Default
                StId = 0; //Default
            }
            else
                ID = 0; //Default
        }

        public void InitAnalysenMerkmal(Renlarex.OfficeLine.Engine.Mandant man, int merkmalId)
        {
            AnalysenMerkmal = AnalysenMerkmaleData.Get(man, merkmalId);
            MerkmalID = merkmalId;
        }

        /// <summary>
        /// MerkmalID and AnalysenMerkmal are reset first. If the name is not found, or the list is
        /// empty, the item ends with ID 0 and a null characteristic, not with the previous values.
        /// </summary>
        public void InitAnalysenMerkmalByBezeichnung(Renlarex.OfficeLine.Engine.Mandant man, string merkmalBezeichnung)
        {
            var analysenMerkmale = AnalysenMerkmaleData.Get(man);
            AnalysenMerkmal = null;
            MerkmalID = 0;
            if (analysenMerkmale.Any())
            {
                // The name match ignores case. When several characteristics share a name, the
                // first one in the returned order wins.
                AnalysenMerkmal = analysenMerkmale.FirstOrDefault(p =>
                    string.Equals(p.Bezeichnung, merkmalBezeichnung, StringComparison.InvariantCultureIgnoreCase));
                if (AnalysenMerkmal != null)
                    MerkmalID = AnalysenMerkmal.MerkmalID;
            }
        }

        /// <summary>
        /// This resets the item to a new master-data-scope state. Text targets and tolerances
        /// become empty strings, while the numeric and date ones become null.
        /// </summary>
        public void Clear()
        {
            ID = 0; //Default
            AbfBereich = ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm; //Default
            BelPosId = 0; //Default
            StId = 0; //Default
            MerkmalID = 0; //Default
            AnalysenMerkmal = null;
            //Analysenmerkmal-/ Artikel-Eigenschaften
            AnalyseIntervall = 0;
            AnalyseIntervallCounter = 0;
            AnalyseIntervallModus = ChargenAnalysenEnum.AnalyseIntervallModus.AnaIntervallModusAus;
            PflichtwertModus = ChargenAnalysenEnum.PflichtwertModus.PflichtwertModusAus;
            IstDruckMerkmal = false;
            KtoGruppe = null;
            Kto = null;
            Artikelgruppe = null;
            Artikelnummer = null;
            AuspraegungID = 0;
            //Anzeigewerte / Soll- /Toleranzwerte
            SollwertNum = null;
            SollwertText = string.Empty;
            SollwertDate = null;
            ToleranzAbsolutMinNum = null;
            ToleranzAbsolutMinText = string.Empty;
            ToleranzAbsolutMinDate = null;
            ToleranzAbsolutMaxNum = null;
            ToleranzAbsolutMaxText = string.Empty;
            ToleranzAbsolutMaxDate = null;
        }

        /// <summary>
        /// Kopiert die Werte eines Quellobjects auf eine Instanz
        /// </summary>
        /// <param name="source"></param>
        public void CopyValues(ArtikelAnalysenMerkmaleKtoItemAbf source)
        {
            // set all public properties of the baseItem to the instance of the inheriting class
            ReflectionHelper.CopyProperties(source, this);
            // After the property copy, the characteristic is replaced by a clone so this item does
            // not keep the same instance as the other one.
            if (source.AnalysenMerkmal != null)
                AnalysenMerkmal = AnalysenMerkmal.Clone();
            else
                AnalysenMerkmal = null;
        }
    }
}
