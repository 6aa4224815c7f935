/*
 * Moves quantities from source palettes onto destination palettes, with one KommBeleg per
 * destination, keyed by CollectionKey. SetDestinationPalette must be called first: it builds a
 * Mischpalette when none is given and selects the current KommBeleg, which the AddPosition
 * overloads then fill. Each add queues a Zugang tracking event on the parent manager. With a
 * source position it also deducts the quantity from the stored source position, queues an Entnahme
 * event and records a source-to-destination reference. Execute passes the collected references to
 * KommissionierungPalettenPosData.Insert in the given transaction.
 */
using System;
using System.Data;
using System.Collections.Generic;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using belnetor.Sage100.Integration;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Objekt, was die gesamte Umlagerung verwaltet, die zwischen Quell- o. Zwischenpaletten und Destinationpalette stattfindet.
    /// </summary>
    public class KommBelegManager
    {
        /// <summary>
        /// A key is added once and reused by later SetDestinationPalette calls for the same
        /// palette.
        /// </summary>
        private Dictionary<string, KommBeleg> _komBelege;
        /// <summary>
        /// Null until SetDestinationPalette runs; the main AddPosition overload throws while it is
        /// null.
        /// </summary>
        private KommBeleg _currentKomBeleg;
        private readonly short _manId;
        private readonly PalettenManagerBase _parent;
        /// <summary>
        /// When true, KommBeleg merges positions that share Artikelnummer and AuspraegungID instead
        /// of adding a new row.
        /// </summary>
        private readonly bool _artikelZusammenfassen;
        private readonly DateTime _appDatum;
        /// <summary>
        /// Kept in memory across all AddPosition calls until Execute hands them to the insert.
        /// </summary>
        private readonly List<KommissionierungPalettenPosItem> _palPosRefs;

        public KommBelegManager(IDbConnection conn, IDbTransaction trans, short manId, PalettenManagerBase palettenManager, DateTime appDatum)
        {
            _komBelege = new Dictionary<string, KommBeleg>();

            _currentKomBeleg = null;
            _manId = manId;
            _parent = palettenManager;
            _artikelZusammenfassen = (bool) MandantPropertyManager.GetBoolValue(conn, trans, manId, 250203976);
            _appDatum = appDatum;
            _palPosRefs = new List<KommissionierungPalettenPosItem>();
        }

        public Dictionary<string, KommBeleg> KomBelege
        {
            get { return _komBelege; }
            set { _komBelege = value; }
        }

        public KommBeleg CurrentKomBeleg
        {
            get { return _currentKomBeleg; }
        }

        /// <summary>
        /// When palette is null, a new Mischpalette is built from templatePalette. The KommBeleg
        /// wraps the palette returned by _parent.GetPaletteStamm, not the passed object, so later
        /// adds change that instance.
        /// </summary>
        public KommBeleg SetDestinationPalette(IDbConnection conn, IDbTransaction trans, short manId, short belegJahr, PaletteItem palette, PaletteItem templatePalette)
        {
            if (palette == null)
                palette = CreateMischpalette(conn, trans, manId, belegJahr, templatePalette);

            // Only the first call for a key loads the stored palette; later calls keep the
            // existing KommBeleg and the positions it has gathered.
            if (!_komBelege.ContainsKey(palette.CollectionKey))
            {
                PaletteItem stammPal = _parent.GetPaletteStamm(conn, trans, manId, palette.Versandeinheit, palette.Belegjahr);
                _komBelege.Add(palette.CollectionKey, new KommBeleg(stammPal));
            }
            _currentKomBeleg = _komBelege[palette.CollectionKey];
            return _currentKomBeleg;
        }

        public PalettePosItem AddPosition(IDbConnection conn, IDbTransaction trans, MengePositionItem menge, PalettePosItem sourcePalPos)
        {
            return AddPosition(conn, trans, menge, sourcePalPos, Lagerwirkung.Normal);
        }

        public PalettePosItem AddPosition(IDbConnection conn, IDbTransaction trans, MengePositionItem menge, PalettePosItem sourcePalPos, Lagerwirkung lagerwirkung)
        {
            if (sourcePalPos == null) throw new ArgumentNullException("sourcePalPos", "sourcePalPos required!");

            ArtikelItem artikel = ArtikelData.Get(conn, trans, sourcePalPos.Mandant, sourcePalPos.Artikelnummer);
            // The article is read with the source position's Mandant, while _manId is used for the
            // rest of the call.
            return AddPosition(conn, trans, _manId, artikel, sourcePalPos.AuspraegungID.GetValueOrDefault(), menge, sourcePalPos, lagerwirkung);
        }

        public PalettePosItem AddPosition(IDbConnection conn, IDbTransaction trans, short manId, ArtikelItem artikel, int auspraegungId, MengePositionItem menge, PalettePosItem sourcePalPos)
        {
            return AddPosition(conn, trans, manId, artikel, auspraegungId, menge, sourcePalPos, Lagerwirkung.Normal);
        }

        public PalettePosItem AddPosition(IDbConnection conn, IDbTransaction trans, short manId, ArtikelItem artikel, int auspraegungId, MengePositionItem menge, PalettePosItem sourcePalPos, Lagerwirkung lagerwirkung)
        {
            if (_currentKomBeleg == null)
                throw new InvalidOperationException("Please set Destination Palette first");

            // Cloned before any reset, so sourceMenge keeps the requested quantity for the source
            // deduction, the Entnahme event and the reference, even after ResetMenge has changed
            // menge for Virtuell.
            MengePositionItem sourceMenge = menge.Clone();
            if (lagerwirkung == Lagerwirkung.Virtuell)
                menge.ResetMenge();

            // Only the branch without a source position uses variant.
            ArtikelVariantItem variant = artikel.Varianten.Find(v => v.AuspraegungID == auspraegungId);

            // With a source, the row is copied from it, and the destination takes over the
            // Lagerplatz and the lowest Freigabestatus. Without one, a new row is built from the
            // article and variant.
            PalettePosItem destPalPos = sourcePalPos != null
                                            ? _currentKomBeleg.AddPosition(menge, sourcePalPos, _artikelZusammenfassen)
                                            : _currentKomBeleg.AddPosition(conn, trans, artikel, variant, menge, _artikelZusammenfassen);

            // The clone is set to this call's quantity, so with merging (5 already present, plus
            // 3) the returned item and the event show 3, not the total of 8.
            destPalPos = destPalPos.Clone(true);
            destPalPos.SetMenge(menge);

            var event1 = new TrackingEvent(manId, _appDatum, _parent.MitarbeiterNummer, _parent._verursacherTyp, _parent._verursacherTypDetaliert, _parent._verursacherId, _parent._verursacherMaschineId)
            {
                EventTyp = TrackingEventType.Kommissionierung,
                LagerWirkung = PalLagerwirkung.Zugang,
                ZielLagerPlatzId = destPalPos.ParentPalette.LagerplatzID,
                Palette = destPalPos.Clone(true).ParentPalette
            };
            // Events are only queued on the parent here, not written.
            _parent.TrackingQueue.Enqueue(event1);

            // Without a source there is nothing to deduct or reference, so only the Zugang event
            // is queued.
            if (sourcePalPos == null)
                return destPalPos;

            // The deduction goes to the position returned by the parent's GetPalettePosStamm.
            PalettePosItem palPosOriginal = _parent.GetPalettePosStamm(conn, trans, manId, sourcePalPos.Versandeinheit, sourcePalPos.Belegjahr, sourcePalPos.StID);
            palPosOriginal.SubstractMenge(sourceMenge);

            // The clone carries only the moved quantity, so the Entnahme event and the reference
            // show sourceMenge rather than the source position's full stock.
            var sourcePalPosItem = sourcePalPos.Clone(true);
            sourcePalPosItem.SetMenge(sourceMenge);

            var event2 = new TrackingEvent(manId, _appDatum, _parent.MitarbeiterNummer, _parent._verursacherTyp, _parent._verursacherTypDetaliert, _parent._verursacherId, _parent._verursacherMaschineId)
            {
                EventTyp = TrackingEventType.Kommissionierung,
                LagerWirkung = PalLagerwirkung.Entnahme,
                QuellLagerPlatzId = sourcePalPos.ParentPalette.LagerplatzID,
                Palette = sourcePalPosItem.ParentPalette
            };
            _parent.TrackingQueue.Enqueue(event2);

            // Links destination keys to source keys. The quantities come from the source clone, so
            // they hold sourceMenge even when Virtuell reset the destination quantity.
            _palPosRefs.Add(new KommissionierungPalettenPosItem
            {
                Mandant = manId,
                Versandeinheit = destPalPos.Versandeinheit,
                Belegjahr = destPalPos.Belegjahr,
                StID = destPalPos.StID,
                ReferenzStID = destPalPos.ReferenzStID,
                SourceVersandeinheit = sourcePalPosItem.Versandeinheit,
                SourceBelegjahr = sourcePalPosItem.Belegjahr,
                SourceStID = sourcePalPosItem.StID,
                SourceRefStID = sourcePalPosItem.ReferenzStID,
                Artikelnummer = destPalPos.Artikelnummer,
                AuspraegungID = destPalPos.AuspraegungID,
                Menge = sourcePalPosItem.Menge,
                MengeArt = sourcePalPosItem.MengeArt,
                MengeBasis = sourcePalPosItem.MengeBasis,
                MengeBasisEinheit = sourcePalPosItem.MengeBasisEinheit,
                Mengeneinheit = sourcePalPosItem.Mengeneinheit,
                Benutzer = _parent.MitarbeiterNummer
            });

            return destPalPos;
        }

        private PaletteItem CreateMischpalette(IDbConnection conn, IDbTransaction trans, short manId, short belegjahr, PaletteItem templatePalette)
        {
            string platzCodeMischpalette = MandantPropertyManager.GetValue(conn, trans, manId, 250203930);
            var palette = _parent.GetNewPalette(conn, trans, manId, _appDatum, 0, belegjahr, platzCodeMischpalette, 0, templatePalette);

            // With a template, FreigabeStatus stays as GetNewPalette set it.
            if (templatePalette == null)
                palette.FreigabeStatus = FreigabeStatus.FreigegebenFuerKommissionierung;
            
            palette.IstScanVerarbeitet = true;
            palette.IstVerarbeitet2Fertigmeldung = true;
            return palette;
        }

        public void Execute(IDbConnection conn, IDbTransaction trans)
        {
            KommissionierungPalettenPosData.Insert(conn, trans, _palPosRefs);
        }

        public PalettePosItem SplitPalette(IDbConnection conn, IDbTransaction trans, PalettePosItem palPosSource, MengePositionItem menge)
        {
            // Passing null always starts a new Mischpalette based on the source's palette; the
            // quantity then moves with Lagerwirkung Normal.
            SetDestinationPalette(conn, trans, palPosSource.Mandant, DateFunctions.ManJahr, null, palPosSource?.ParentPalette);

            var ppi = AddPosition(conn, trans, menge, palPosSource);
            return ppi;
        }
    }
}
