/*
 * Turns the fields read from a scanned barcode into a scan position and then into a document
 * position reference. BarCodeResult maps field names to their raw text and picks a quantity, a
 * weight and a best-before or expiry date from whichever keys are present. GetBarcodeScannPosition
 * packs these into a BarcodeScannPosition. ToMdeBelegPositionReference then turns that position
 * into a reference, using the position's quantity calculator and the entry and base units.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Exception type specific to barcode parsing; it adds no members beyond the two base
    /// constructors.
    /// </summary>
    public class BarCodeParserException : Exception
    {
        public BarCodeParserException() : base() { }
        public BarCodeParserException(string message) : base(message) { }
    }

    /// <summary>
    /// Keys are field names and values are the unconverted text, so every typed property here
    /// converts on each read.
    /// </summary>
    public class BarCodeResult : Dictionary<string, string>
    {
        public decimal? GetGewicht
        {
            get
            {
                // When several weight keys are present, the last one checked wins: a result
                // holding both Nettogewicht and KundeGewicht28 yields the KundeGewicht28 value.
                string gross = null;
                if (ContainsKey("Nettogewicht")) gross = this["Nettogewicht"];
                if (ContainsKey("Bruttogewicht")) gross = this["Bruttogewicht"];
                if (ContainsKey("KundeGewicht22")) gross = this["KundeGewicht22"];
                if (ContainsKey("KundeGewicht24")) gross = this["KundeGewicht24"];
                if (ContainsKey("KundeGewicht25")) gross = this["KundeGewicht25"];
                if (ContainsKey("KundeGewicht26")) gross = this["KundeGewicht26"];
                if (ContainsKey("KundeGewicht28")) gross = this["KundeGewicht28"];
                return gross.FormatMengeCurrentCulture();
            }
        }

        public decimal? GetMenge
        {
            get
            {
                // Same last-present-wins order as the weight: a result with both Menge and
                // NettoVolumenQuadrat yields the NettoVolumenQuadrat value.
                string menge = null;
                if (ContainsKey("Menge")) menge = this["Menge"];
                if (ContainsKey("MengeInVK")) menge = this["MengeInVK"];
                if (ContainsKey("Laenge31")) menge = this["Laenge31"];
                if (ContainsKey("Laenge31")) menge = this["Laenge31"];
                if (ContainsKey("DickeTiefeHoehe31")) menge = this["DickeTiefeHoehe31"];
                if (ContainsKey("Flaeche31")) menge = this["Flaeche31"];
                if (ContainsKey("NettoVolumenLiter")) menge = this["NettoVolumenLiter"];
                if (ContainsKey("NettoVolumenKubik")) menge = this["NettoVolumenKubik"];
                if (ContainsKey("Laenge33")) menge = this["Laenge33"];
                if (ContainsKey("Laenge33")) menge = this["Laenge33"];
                if (ContainsKey("DickeTiefeHoehe33")) menge = this["DickeTiefeHoehe33"];
                if (ContainsKey("Flaeche33")) menge = this["Flaeche33"];
                if (ContainsKey("BruttoVolumenLiter")) menge = this["BruttoVolumenLiter"];
                if (ContainsKey("BruttoVolumenKubik")) menge = this["BruttoVolumenKubik"];
                if (ContainsKey("NettoVolumenQuadrat")) menge = this["NettoVolumenQuadrat"];
                return menge.FormatMengeCurrentCulture();
            }
        }

        public DateTime? ChargeMHD
        {
            get
            {
                // Mindesthaltbarkeitdatum takes precedence over Verfallsdatum when both are
                // present.
                if (ContainsKey("Mindesthaltbarkeitdatum") == false && ContainsKey("Verfallsdatum") == false)
                    return null;
                var text = ContainsKey("Mindesthaltbarkeitdatum") ? this["Mindesthaltbarkeitdatum"] : this["Verfallsdatum"];
                // Four characters are read as yyMM with ParseExact, which throws a FormatException
                // on invalid text instead of returning null.
                if (text.Length == 4)
                    return DateTime.ParseExact(text, "yyMM", System.Globalization.CultureInfo.InvariantCulture);
                if (text.Length == 6)
                {
                    // A day of 00 stands for the whole month and resolves to its last day: the
                    // first of the month, plus one month, minus one day, so a February value gives
                    // the 28th or 29th.
                    if (text.EndsWith("00") && DateTime.TryParseExact(text.Substring(0, 4), "yyMM", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out DateTime month))
                        return month.AddMonths(1).AddDays(-1);
                    if (DateTime.TryParseExact(text, "yyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out DateTime day))
                        return day;
                    return null;
                }

                // Any other length falls back to culture-dependent parsing with the current
                // culture.
                if (DateTime.TryParse(text, out DateTime date))
                    return date;

                return null;
            }

        }
        public BarcodeScannPosition GetBarcodeScannPosition()
        {
            var menge = this.GetMenge;
            var gewicht = this.GetGewicht;
            // A result still yields a position when neither value converts, as long as it has a
            // serial number, a batch number or a MengeInVK key.
            if (menge == null && gewicht == null && ContainsKey("Seriennummer") == false && ContainsKey("Chargenummer") == false && ContainsKey("MengeInVK") == false)
                return null;
            var retVal = new BarcodeScannPosition();
            if (ContainsKey("Artikelnummer")) retVal.Artikelnummer = this["Artikelnummer"];
            // A GTIN overrides an Artikelnummer when both are present.
            if (ContainsKey("GTIN")) retVal.Artikelnummer = this["GTIN"];
            if (ContainsKey("Chargenummer")) retVal.Charge = new BarcodeScannPositionCharge() { Charge = this["Chargenummer"], MHD = this.ChargeMHD };
            if (ContainsKey("Seriennummer")) retVal.Seriennummer = this["Seriennummer"];
            if (gewicht != null) retVal.Gewicht = gewicht;
            if (menge != null) retVal.Menge = menge;
            // Without a quantity, the weight also serves as the quantity.
            if (menge == null && gewicht != null) retVal.Menge = gewicht;
            return retVal;
        }
    }

    /// <summary>
    /// Carrier for one scanned item between barcode parsing and the document position reference.
    /// </summary>
    public class BarcodeScannPosition
    {
        public string Artikelnummer { get; set; }
        public int AuspraedungId { get; set; }
        public decimal? Menge { get; set; }
        public decimal? Gewicht { get; set; }
        public BarcodeScannPositionCharge Charge { get; set; }
        public string Seriennummer { get; set; }

        /// <summary>
        /// Later rules override earlier ones: the scanned quantity, then the entry unit's weight,
        /// then the base unit's weight, then a serial number. The batch entry receives the final
        /// base quantity.
        /// </summary>
        public MdeBelegPositionReferenz ToMdeBelegPositionReference(MdeBelegPosition mdePos, MengeneinheitenItem me, MengeneinheitenItem basisMe)
        {
            var snMenge = 1;
            var retVal = new MdeBelegPositionReferenz() { Parent = mdePos, Menge = Menge };
            retVal.MengeBasis = mdePos.MengenCalculator.GetMengeBasis(retVal.Menge.GetValueOrDefault(), mdePos.MengeArt.GetValueOrDefault());
            // With a weight entry unit, the quantity becomes weight times that unit's factor; for
            // example, a weight of 2.5 with factor 1000 gives 2500.
            if (me.IstGewichtseinheit && this.Gewicht.HasValue)
            {
                retVal.MengeBasis = mdePos.MengenCalculator.GetMengeBasis(this.Gewicht.GetValueOrDefault() * me.Umrechungsfaktor, mdePos.MengeArt.GetValueOrDefault());
                retVal.Menge = this.Gewicht.GetValueOrDefault() * me.Umrechungsfaktor;

            }
            // Base quantity is taken from the weight times the base unit's factor, and the
            // quantity is derived from the same value.
            if (basisMe.IstGewichtseinheit && this.Gewicht.HasValue)
            {
                retVal.MengeBasis = this.Gewicht.GetValueOrDefault() * basisMe.Umrechungsfaktor;
                retVal.Menge = mdePos.MengenCalculator.GetMenge(this.Gewicht.GetValueOrDefault() * basisMe.Umrechungsfaktor, mdePos.MengeArt.GetValueOrDefault());
            }
            // A serial number always counts as one base unit, whatever weight or quantity was
            // scanned.
            if (string.IsNullOrWhiteSpace(this.Seriennummer) == false)
            {
                retVal.MengeBasis = snMenge;
                retVal.Menge = mdePos.MengenCalculator.GetMenge(retVal.MengeBasis.GetValueOrDefault(), mdePos.MengeArt.GetValueOrDefault());
            }
            // A quantity that comes out as exactly zero while the base is positive is raised to
            // one and the base is recomputed from it. A null quantity does not match this
            // comparison.
            if (retVal.Menge == 0 && retVal.MengeBasis > 0)
            {
                retVal.Menge = snMenge;
                retVal.MengeBasis = mdePos.MengenCalculator.GetMengeBasis(retVal.Menge.GetValueOrDefault(), mdePos.MengeArt.GetValueOrDefault());
            }
            if (this.Charge != null)
            {
                retVal.Chargen.Add(new MdeBelegPositionReferenzCh() { Charge = Charge.Charge, Verfallsdatum = Charge.MHD, Menge = retVal.MengeBasis });
            }
            if (string.IsNullOrWhiteSpace(this.Seriennummer) == false)
            {
                retVal.Serien.Add(new MdeBelegPositionReferenzSn() { Seriennummer = Seriennummer });
            }
            return retVal;
        }
    }

    public class BarcodeScannPositionCharge
    {
        public string Charge { get; set; }
        public DateTime? MHD { get; set; }
    }
}
