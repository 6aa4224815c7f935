using System;
using System.Linq;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// A pallet (shipping unit, row of abaPaletten) with its positions and load carriers.
    /// </summary>
    public class PaletteItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "abaPalette";

        /// <summary>Values a screen keeps with the pallet between calls (not stored).</summary>
        [SqlIgnoreProperty]
        public System.Collections.Generic.Dictionary<string, object> Parameters { get; private set; } = new System.Collections.Generic.Dictionary<string, object>();

        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int PalID { get; set; }
        public string VersandeinheitFormatiert { get; set; }
        public string PalIDFormatiert { get; set; }
        public long? VaterVersandeinheit { get; set; }
        public short? VaterBelegjahr { get; set; }
        public string VaterVersandeinheitFormatiert { get; set; }
        public DateTime? Herstellungsdatum { get; set; }
        public string HergestelltVon { get; set; }
        public string HergestelltVonBenutzer { get; set; }
        public string MaschinenNr { get; set; }
        public int? ProdAuftragNr { get; set; }
        public int? LfdNummerInFA { get; set; }
        public int LfdNummerInAbfBeleg { get; set; }
        public FreigabeStatus FreigabeStatus { get; set; }
        public int? LagerplatzID { get; set; }
        public bool IstInBestand { get; set; }
        public bool IstScanVerarbeitet { get; set; }
        public bool IstVerarbeitet2Fertigmeldung { get; set; }
        // columns of abaPaletten the applicator import (094) sets
        public int? SchichtID { get; set; }
        public short? Schichtart { get; set; }
        public short? Schichtnummer { get; set; }
        public string StatusBearbeiter { get; set; }
        public DateTime? StatusDatum { get; set; }
        public string RFID { get; set; }
        public bool IstAnbruchPalette { get; set; }
        public string Langtext { get; set; }
        public bool Aktiv { get; set; } = true;
        public bool IstGeloescht { get; set; }
        public decimal? Nettogewicht { get; set; }
        public decimal? Bruttogewicht { get; set; }
        public decimal? Taragewicht { get; set; }
        public DateTime? GescanntDatum { get; set; }
        public short? Sperrgrund { get; set; }
        public int? BewegungsId { get; set; }
        // dimensions, layers and compartment that 078 sets from the hand-held's capture
        public decimal? Laenge { get; set; }
        public decimal? Breite { get; set; }
        public decimal? Hoehe { get; set; }
        public int? AnzahlLagen { get; set; }
        public int? AnzahlIEKartonProLage { get; set; }
        public string Packfach { get; set; }
        // customer and supplier of the document the pallet lies on (095 fills them from the document)
        public string Kunde { get; set; }
        public string KundeMatchcode { get; set; }
        public string KundeName1 { get; set; }
        public string KundeName2 { get; set; }
        public int? KundeAdressNr { get; set; }
        public string KundeAnrede { get; set; }
        public string KundeZusatz { get; set; }
        public string KundeStrasse { get; set; }
        public string KundeLand { get; set; }
        public string KundePLZ { get; set; }
        public string KundeOrt { get; set; }
        public string KundeILN { get; set; }
        public string Lieferant { get; set; }
        public string LieferantMatchcode { get; set; }
        public string LieferantName1 { get; set; }
        public string LieferantName2 { get; set; }
        public int? LieferantAdressNr { get; set; }
        public string LieferantAnrede { get; set; }
        public string LieferantZusatz { get; set; }
        public string LieferantStrasse { get; set; }
        public string LieferantLand { get; set; }
        public string LieferantPLZ { get; set; }
        public string LieferantOrt { get; set; }
        public string LieferantILN { get; set; }
        public int? VorIdEk { get; set; }
        public int? VorIdVk { get; set; }
        public int? BelIDEK { get; set; }
        public string BelegnummerEK { get; set; }
        public int? BelIDVK { get; set; }
        public string BelegnummerVK { get; set; }

        /// <summary>Language of the labels (095 print).</summary>
        [SqlIgnoreProperty]
        public string Sprache { get; set; }

        /// <summary>The location as loaded, before this run moved the pallet.</summary>
        [SqlIgnoreProperty]
        public int? LagerPlatzIdLoaded { get; set; }

        /// <summary>Pallets lying on this one (their VaterVersandeinheit is this pallet).</summary>
        [SqlIgnoreProperty]
        public PaletteItemCollection ChildPaletten { get; internal set; } = new PaletteItemCollection();

        /// <summary>The pallet this one lies on, once SetVaterPalette joined them (078).</summary>
        [SqlIgnoreProperty]
        public PaletteItem VaterPalette { get; private set; }
        public byte[] Timestamp { get; set; }

        [SqlIgnoreProperty]
        public EntityStatus EntityStatus { get; set; } = EntityStatus.Added;

        [SqlIgnoreProperty]
        public PalettePosItemCollection Positionen { get; internal set; } = new PalettePosItemCollection();

        [SqlIgnoreProperty]
        public LadungstraegerCollection LadungstraegerCol { get; set; } = new LadungstraegerCollection();
        /// <summary>The pallet's load carrier (not a layer separator), or null.</summary>
        [SqlIgnoreProperty]
        public LadungstraegerItem Ladungstraeger => LadungstraegerCol.FirstOrDefault(lt => lt.Typ == Ladungstraegertyp.Ladungstraeger);

        [SqlIgnoreProperty]
        public string CollectionKey => GetCollectionKey(Versandeinheit, Belegjahr);

        public static string GetCollectionKey(long versandeinheit, short belegjahr)
        {
            return $"{versandeinheit}:{belegjahr}";
        }

        /// <summary>The shipping unit and year of a CollectionKey (078).</summary>
        public static PaletteKey GetPaletteKey(string collectionKey)
        {
            var parts = collectionKey.Split(':');
            return new PaletteKey { Versandeinheit = long.Parse(parts[0]), Belegjahr = short.Parse(parts[1]) };
        }

        // the measures captured on the hand-held (078)
        public void SetNettoGewicht(decimal value) => Nettogewicht = value;
        public void SetTaraGewicht(decimal value) => Taragewicht = value;
        public void SetBruttoGewicht(decimal value) => Bruttogewicht = value;
        public void SetLaenge(decimal value) => Laenge = value;
        public void SetBreite(decimal value) => Breite = value;
        public void SetHoehe(decimal value) => Hoehe = value;
        public void SetAnzahlKartonProLage(int value) => AnzahlLagen = value;
        public void SetAnzahlIEKartonProLage(int value) => AnzahlIEKartonProLage = value;

        /// <summary>
        /// deep: with positions (batches, serial numbers, subpositions) and load carriers; else the head alone.
        /// </summary>
        public PaletteItem Clone(bool deep)
        {
            var clone = (PaletteItem)MemberwiseClone();
            clone.UserDefinedFields = UserDefinedFields.Clone();
            clone.Parameters = new System.Collections.Generic.Dictionary<string, object>(Parameters);
            clone.Positionen = new PalettePosItemCollection();
            clone.LadungstraegerCol = new LadungstraegerCollection();
            clone.ChildPaletten = new PaletteItemCollection();
            if (deep)
            {
                clone.Positionen = Positionen.Clone(clone, true);
                clone.LadungstraegerCol = LadungstraegerCol.Clone();
            }
            return clone;
        }

        /// <summary>
        /// Puts this pallet on the given one: the father key is set and the pallet joins the father's children.
        /// </summary>
        public void SetVaterPalette(PaletteItem vater)
        {
            VaterVersandeinheit = vater.Versandeinheit;
            VaterBelegjahr = vater.Belegjahr;
            VaterVersandeinheitFormatiert = vater.VersandeinheitFormatiert;
            VaterPalette = vater;
            if (!vater.ChildPaletten.Contains(CollectionKey))
                vater.ChildPaletten.Add(this);
        }

        /// <summary>
        /// Takes the pallet off its father (the caller removes it from the father's children).
        /// </summary>
        public void RemoveFromVater()
        {
            VaterVersandeinheit = null;
            VaterBelegjahr = null;
            VaterVersandeinheitFormatiert = null;
            VaterPalette = null;
        }

        /// <summary>
        /// Takes the positions and load carriers of another copy of the same pallet in: a position of the same key
        /// gets its quantity, a new one is added.
        /// </summary>
        public void Merge(PaletteItem palette)
        {
            foreach (var pos in palette.Positionen)
            {
                if (Positionen.Contains(pos.CollectionKey))
                    Positionen[pos.CollectionKey].AddMenge(pos.ToMengePosition(), true);
                else
                    Positionen.Add(pos.Clone(this, true));
            }
            foreach (var lt in palette.LadungstraegerCol)
                LadungstraegerCol.Merge(lt.Clone());
        }

        /// <summary>
        /// Same pallet on the same location with identical positions and user-defined fields.
        /// </summary>
        public bool IsIdentical(PaletteItem palette)
        {
            return palette != null
                && CollectionKey == palette.CollectionKey
                && LagerplatzID.GetValueOrDefault() == palette.LagerplatzID.GetValueOrDefault()
                && UserDefinedFields.IsIdentical(palette.UserDefinedFields)
                && Positionen.IsIdentical(palette.Positionen);
        }

        private int NextStID()
        {
            var all = Positionen.ToFlatList();
            return all.Count == 0 ? 1 : all.Max(p => p.StID) + 1;
        }

        /// <summary>
        /// New position with the article data of the source position and no quantity.
        /// </summary>
        public PalettePosItem AddPosition(PalettePosItem sourcePalPos)
        {
            var pos = sourcePalPos.Clone(false);
            pos.Mandant = Mandant;
            pos.Versandeinheit = Versandeinheit;
            pos.Belegjahr = Belegjahr;
            pos.StID = NextStID();
            pos.ReferenzStID = null;
            pos.UrsprungsVersandeinheit = sourcePalPos.Versandeinheit;
            pos.UrsprungsBelegJahr = sourcePalPos.Belegjahr;
            pos.UrsprungsStID = sourcePalPos.StID;
            pos.MengeBasis = 0;
            pos.ParentPalette = this;
            Positionen.Add(pos);
            return pos;
        }

        /// <summary>
        /// New position of the article variant; with referenzStID &gt; 0 as subposition of that position.
        /// </summary>
        public PalettePosItem AddPosition(ArtikelItem artikel, int auspraegungId, int referenzStID, UserDefinedFieldsCollection userDefinedFields)
        {
            var pos = new PalettePosItem()
            {
                Mandant = Mandant,
                Versandeinheit = Versandeinheit,
                Belegjahr = Belegjahr,
                StID = NextStID(),
                ParentPalette = this,
                UserDefinedFields = userDefinedFields
            };
            pos.SetArtikel(artikel, artikel.Varianten.Find(v => v.AuspraegungID == auspraegungId));
            if (referenzStID > 0)
            {
                pos.ReferenzStID = referenzStID;
                Positionen.ToFlatList().Find(p => p.StID == referenzStID).SubPositionen.Add(pos);
            }
            else
                Positionen.Add(pos);
            return pos;
        }

        /// <summary>
        /// Puts the load carrier on the pallet; one of the same carrier and type is replaced.
        /// </summary>
        public void SetLadungstraeger(LadungstraegerItem ladungstraeger)
        {
            var lt = ladungstraeger.Clone();
            lt.Mandant = Mandant;
            lt.Versandeinheit = Versandeinheit;
            lt.BelegJahr = Belegjahr;
            if (LadungstraegerCol.Contains(lt.CollectionKey))
                LadungstraegerCol.Remove(lt.CollectionKey);
            LadungstraegerCol.Add(lt);
        }

        /// <summary>
        /// Recalculates the positions (with positionen), the number of load carriers (per pallet or per layer) and
        /// the weights: net from the positions, tare from the load carriers, gross = positions' gross + tare.
        /// </summary>
        public void Calculate(bool positionen)
        {
            if (positionen)
                foreach (var pos in Positionen)
                    pos.Calculate();

            var lagen = Positionen.Count == 0 ? 0 : Positionen.Max(p => p.AnzahlLagen ?? 0);
            foreach (var lt in LadungstraegerCol)
                lt.Anzahl = lt.Berechnungsart == LadungstraegerBerechnungsart.AnzahlProLage ? lt.AnzahlFaktor * lagen : lt.AnzahlFaktor;

            Taragewicht = LadungstraegerCol.Sum(lt => (lt.Gewicht ?? 0) * lt.Anzahl);
            Nettogewicht = Positionen.Sum(p => p.Nettogewicht ?? 0);
            Bruttogewicht = Positionen.Sum(p => p.Bruttogewicht ?? 0) + Taragewicht;
        }

        /// <summary>
        /// Hands the pallet's keys to its positions (new positions get the next StID) and load carriers.
        /// </summary>
        public void UpdateKeys()
        {
            foreach (var pos in Positionen.ToFlatList())
            {
                pos.Mandant = Mandant;
                pos.Versandeinheit = Versandeinheit;
                pos.Belegjahr = Belegjahr;
                pos.ParentPalette = this;
            }
            foreach (var pos in Positionen)
                pos.UpdateKeys();
            foreach (var lt in LadungstraegerCol)
            {
                lt.Mandant = Mandant;
                lt.Versandeinheit = Versandeinheit;
                lt.BelegJahr = Belegjahr;
            }
        }
    }
}
