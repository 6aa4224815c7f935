// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.IVBelegePositionenItem: a line of a count list (row of KHKIVBelegePositionen) with its counted batches and serial numbers, which are saved with it.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class IVBelegePositionenItem : EntityItem
    {
        private IVBelegePositionenChargenSet _chargen;
        private IVBelegePositionenSerienNrSet _serienNr;

        public short Mandant { get; set; }
        public int ZaehllisteID { get; set; }
        /// <summary>The count list of the line, where a caller sets it.</summary>
        public IVBelegeItem Parent { get; set; }
        public int Position { get; set; }
        public string Artikelnummer { get; set; }
        public string ArtikelnummerValue => Artikelnummer ?? string.Empty;
        public int? AuspraegungID { get; set; }
        public int AuspraegungIDValue => AuspraegungID.GetValueOrDefault();
        public string Matchcode { get; set; }
        public string Lagerkennung { get; set; }
        public string LagerkennungValue => Lagerkennung ?? string.Empty;
        public int? Dimension1 { get; set; }
        public int? Dimension2 { get; set; }
        public int? Dimension3 { get; set; }
        public int PlatzID { get; set; }
        public short? InventurmethodePos { get; set; }
        public string Artikelgruppe { get; set; }
        public string Hauptartikelgruppe { get; set; }
        public string Vaterartikelgruppe { get; set; }
        public string Lagermengeneinheit { get; set; }
        public decimal? Buchbestand { get; set; }
        public decimal BuchbestandValue => Buchbestand.GetValueOrDefault();
        public decimal? Istbestand { get; set; }
        public decimal? Differenz { get; set; }
        public decimal? LetzterEK { get; set; }
        public decimal? MittlererEK { get; set; }
        public decimal? KalkulatorischerEK { get; set; }
        public decimal? Bewertungssatz { get; set; }
        public bool Chargenpflichtig { get; set; }
        public bool Seriennrpflichtig { get; set; }
        public string EANNummer { get; set; }
        public short? Sperrstatus { get; set; }
        public string Entnahmeverfahren { get; set; }
        public string EntnahmeverfahrenValue => Entnahmeverfahren;
        public bool EditFlag { get; set; }

        /// <summary>The counted batches of the line (KHKIVBelegePositionenChargen), read on first use.</summary>
        public IVBelegePositionenChargenSet RelatedIVBelegePositionenChargen
        {
            get
            {
                if (_chargen != null) return _chargen;
                _chargen = new IVBelegePositionenChargenSet(this);
                if (Device != null) _chargen.AddRange(RelatedTable<IVBelegePositionenChargenItem>("KHKIVBelegePositionenChargen", "Charge").GetList(Clause()));
                return _chargen;
            }
        }

        /// <summary>The counted serial numbers of the line (KHKIVBelegePositionenSerienNr), read on first use.</summary>
        public IVBelegePositionenSerienNrSet RelatedIVBelegePositionenSerienNr
        {
            get
            {
                if (_serienNr != null) return _serienNr;
                _serienNr = new IVBelegePositionenSerienNrSet(this);
                if (Device != null) _serienNr.AddRange(RelatedTable<IVBelegePositionenSerienNrItem>("KHKIVBelegePositionenSerienNr", "Seriennummer").GetList(Clause()));
                return _serienNr;
            }
        }

        public IVBelegePositionenChargenSet GetRelatedIVBelegePositionenChargen() => RelatedIVBelegePositionenChargen;
        public IVBelegePositionenSerienNrSet GetRelatedIVBelegePositionenSerienNr() => RelatedIVBelegePositionenSerienNr;

        private QueryParameterList Clause()
        {
            var clause = new QueryParameterList();
            clause.AddClauseParameter("Mandant", Mandant);
            clause.AddClauseParameter("ZaehllisteID", ZaehllisteID);
            clause.AddClauseParameter("Position", Position);
            return clause;
        }

        internal EntityTable<TItem> RelatedTable<TItem>(string table, string key) where TItem : class, new()
            => new EntityTable<TItem>(Device, table, "Mandant", "ZaehllisteID", "Position", key);

        protected override void SaveRelated(EntitySaveOptions options)
        {
            if (_chargen != null)
                foreach (var c in _chargen) { c.Position = Position; c.Save(options); }
            if (_serienNr != null)
                foreach (var s in _serienNr) { s.Position = Position; s.Save(options); }
        }
    }
}
