// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Disposition.DispositionPosition: one line of a
// disposition stack (ELBELORDispoStapelPositionen): article and supplier data, purchase quantity from the base
// quantity (minimum order quantity and pack size when the stack says so), supplier price and amount; Write saves it.
using System;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic;

namespace Renlarex.OfficeLine.Wawi.Disposition
{
    public class DispositionPosition
    {
        public int ID { get; set; }
        public short MandantId { get; set; }
        public string Stapelkennung { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungsHandle { get; set; }
        public string Lieferantennummer { get; set; }
        public string Bestellnummer { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public DateTime Bestelltermin { get; set; }
        public int Bestellwoche { get; set; }
        public DateTime Liefertermin { get; set; }
        public int Lieferwoche { get; set; }
        public short? Wiederbeschaffungszeit { get; set; }
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
        public string MengeBasisEinheit { get; set; }
        public string MengeEKEinheit { get; set; }
        public decimal MengeEKUmrechnung { get; set; } = 1m;
        public decimal MengeEKMindest { get; set; }
        public decimal MengeEKGebinde { get; set; }
        public decimal Einzelpreis { get; set; }
        public int Preiseinheit { get; set; } = 1;
        public decimal Rabatt { get; set; }
        public decimal Gesamtpreis { get; set; }
        public decimal GesamtpreisIntern { get; set; }
        public string WKz { get; set; }

        /// <summary>Empties the line (the flags choose the parts to reset; the stand-in resets all).</summary>
        public void Initialize(short flags)
        {
            ID = 0;
            Menge = MengeBasis = Einzelpreis = Rabatt = Gesamtpreis = GesamtpreisIntern = MengeEKMindest = MengeEKGebinde = 0m;
            MengeEKUmrechnung = 1m;
            Preiseinheit = 1;
        }

        /// <summary>Reads the saved line with this ID.</summary>
        public void Read(Mandant man, int id)
        {
            var item = man.MainDevice.Entities.DispostapelPositionen.GetItem(id, man.Id);
            if (item == null) return;
            ID = item.ID;
            MandantId = item.Mandant;
            Stapelkennung = item.Stapelkennung;
            Artikelnummer = item.Artikelnummer;
            AuspraegungsHandle = item.AuspraegungID ?? 0;
            Lieferantennummer = item.Lieferant;
            Menge = item.Menge ?? 0m;
            MengeBasis = item.MengeBasis ?? 0m;
        }

        /// <summary>Takes article, variant and supplier: texts and units of the article, purchase unit, conversion,
        /// minimum quantity, pack size and price of the article's supplier row.</summary>
        public void SetArtikeldaten(DispositionStapel stapel, string artikelnummer, int auspraegungId, string lieferant,
            decimal menge, decimal mengeBasis, bool mitPreis)
        {
            var man = stapel.Mandant;
            Artikelnummer = artikelnummer;
            AuspraegungsHandle = auspraegungId;
            Lieferantennummer = lieferant;
            Menge = menge;
            MengeBasis = mengeBasis;
            var art = man.MainDevice.Entities.Artikel.GetItem(artikelnummer, man.Id);
            if (art != null)
            {
                Bezeichnung1 = art.Bezeichnung1;
                Bezeichnung2 = art.Bezeichnung2;
                MengeBasisEinheit = art.Basismengeneinheit;
            }
            MengeEKEinheit = MengeBasisEinheit;
            WKz = man.WaehrungsManager.GetWaehrung(null)?.Wkz;
            var lief = man.MainDevice.Entities.ArtikelLieferant.GetItem(lieferant, artikelnummer, man.Id, auspraegungId);
            if (lief == null) return;
            Bestellnummer = lief.Bestellnummer;
            MengeEKEinheit = lief.Einkaufsmengeneinheit ?? MengeBasisEinheit;
            MengeEKUmrechnung = lief.UmrechnungsfaktorEK.GetValueOrDefault() == 0 ? 1m : lief.UmrechnungsfaktorEK.Value;
            MengeEKMindest = lief.Mindestbestellmenge ?? 0m;
            MengeEKGebinde = lief.UmrechnungsfaktorVPEK ?? 0m;
            Wiederbeschaffungszeit = lief.Wiederbeschaffungszeit;
            Einzelpreis = lief.Einzelpreis ?? 0m;
            Rabatt = lief.Rabattsatz ?? 0m;
            Preiseinheit = lief.PreiseinheitEK ?? 1;
        }

        /// <summary>Purchase quantity from the base quantity; raised to the minimum order quantity and up to a whole
        /// number of packs when the stack asks for it; the base quantity follows.</summary>
        public void CalculateMenge(DispositionStapel stapel, short mengenart)
        {
            Menge = MengeBasis / MengeEKUmrechnung;
            if (stapel.MitMindestbestellmenge && MengeEKMindest > Menge)
                Menge = MengeEKMindest;
            if (stapel.MitGebindefaktor && MengeEKGebinde != 0m)
                Menge = Math.Ceiling(Menge / MengeEKGebinde) * MengeEKGebinde;
            MengeBasis = Menge * MengeEKUmrechnung;
        }

        /// <summary>The supplier's purchase price for the quantity.</summary>
        public void RefreshPreise(DispositionStapel stapel)
        {
            decimal preis = 0m, rabatt = 0m;
            int preiseinheit = 0;
            if (Preise.GetEKEinzelpreis(stapel.Mandant, Artikelnummer, AuspraegungsHandle, Lieferantennummer, Menge, ref preis, ref rabatt, ref preiseinheit))
            {
                Einzelpreis = preis;
                Rabatt = rabatt;
                Preiseinheit = preiseinheit;
            }
        }

        /// <summary>Amount = price × quantity per price unit (10^(unit−1)); the internal amount less the discount.</summary>
        public void CalculateBetrag(DispositionStapel stapel)
        {
            var waehrung = stapel.Mandant.WaehrungsManager.GetWaehrung(WKz);
            var teiler = Preiseinheit <= 1 ? 1m : (decimal)Math.Pow(10, Preiseinheit - 1);
            Gesamtpreis = waehrung.Round(Einzelpreis * Menge / teiler);
            GesamtpreisIntern = Gesamtpreis - waehrung.Round(Gesamtpreis * Rabatt / 100m);
        }

        /// <summary>Saves the line (a new line draws its ID from the counter ELBELORDispoStapelPositionen).</summary>
        public void Write(Mandant man)
        {
            if (ID == 0) ID = man.MainDevice.GetTan("ELBELORDispoStapelPositionen", man.Id);
            var item = man.MainDevice.Entities.DispostapelPositionen.GetItem(ID, man.Id)
                       ?? man.MainDevice.Entities.DispostapelPositionen.Create(ID, man.Id);
            item.Mandant = MandantId == 0 ? man.Id : MandantId;
            item.Stapelkennung = Stapelkennung;
            item.Artikelnummer = Artikelnummer;
            item.AuspraegungID = AuspraegungsHandle;
            item.Lieferant = Lieferantennummer;
            item.Bestellnummer = Bestellnummer;
            item.Bezeichnung1 = Bezeichnung1;
            item.Bezeichnung2 = Bezeichnung2;
            item.Bestelltermin = Bestelltermin;
            item.Bestellwoche = Bestellwoche;
            item.Liefertermin = Liefertermin;
            item.Lieferwoche = Lieferwoche;
            item.Wiederbeschaffungszeit = Wiederbeschaffungszeit;
            item.Menge = Menge;
            item.MengeBasis = MengeBasis;
            item.MengeBasisEinheit = MengeBasisEinheit;
            item.MengeEKEinheit = MengeEKEinheit;
            item.MengeEKUmrechnung = MengeEKUmrechnung;
            item.MengeEKMindest = MengeEKMindest;
            item.MengeEKGebinde = MengeEKGebinde;
            item.Einzelpreis = Einzelpreis;
            item.Preiseinheit = Preiseinheit;
            item.Rabatt = Rabatt;
            item.Gesamtpreis = Gesamtpreis;
            item.GesamtpreisIntern = GesamtpreisIntern;
            item.WKz = WKz;
            item.Save();
        }
    }
}
