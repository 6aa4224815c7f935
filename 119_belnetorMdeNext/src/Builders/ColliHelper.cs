/*
 * Captures the individual packages (collis) of a document position as weights and merges them into
 * a working copy of its position reference. IsColliErfassung gates every entry point.
 * RequestCollies resolves a single batch when batches are required, then calls
 * RequestColliesWithChargeSerienNr. That method picks a capture mode, opens the capture page with
 * HandleUserInput as its per-scan callback, and waits for the page to close. On a result it hands
 * the packages to SyncPositionReference, which rebuilds packages, batches, serials and quantities.
 * The mode, batch and serial fields plus the lowercase-keyed check caches are shared state, and
 * each request sets them first.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using Microsoft.Extensions.DependencyInjection;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Builders
{
    public class ColliHelper
    {
        /// <summary>
        /// Key of the article's user-defined field; an article without it is never captured as
        /// collis.
        /// </summary>
        private const string MengeArtColli = "USER_MengeArtColli";

        /// <summary>
        /// True only when both arguments are set, the document type's Collipflicht is -1, the
        /// position has an article, Nachweispflicht is not positive and the article carries the
        /// colli field; any other case yields false.
        /// </summary>
        public static bool IsColliErfassung(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos)
        {
            if (mdeBuilder == null) return false;
            if (mdePos == null) return false;
            if (mdeBuilder.MdeBelegart.Collipflicht != -1) return false;
            if (mdePos.ArtikelItem == null) return false;
            if (mdePos.Nachweispflicht > 0) return false;
            if (!mdePos.ArtikelItem.UserDefinedFields.Contains(MengeArtColli)) return false;
            if (!(mdePos.ArtikelItem.UserDefinedFields[MengeArtColli].GetValue<short>() is short)) return false;
            return true;
        }

        private readonly INavigation _nav;

        private readonly MdeBelegBuilderBase _mdeBuilder;
        private readonly MdeBelegPosition _mdePos;

        /// <summary>
        /// Object produced by Clone, with Parent pointed back at the position; all edits go here
        /// and it is what the request methods return.
        /// </summary>
        private readonly MdeBelegPositionReferenz _mdePosRef;

        /// <summary>
        /// Set by RequestColliesWithChargeSerienNr and read by HandleUserInput,
        /// SyncPositionReference, ToChargen and ToSerien, so those must run after it within a
        /// request.
        /// </summary>
        private CollieErfassungMode _erfassungMode;
        private string? _charge;
        private string? _seriennummer;

        private readonly MengenCalculatorColli _colliCalculator;

        /// <summary>
        /// Keys are lowercase batch numbers. A value can be null when PopulateCheckCharge finds no
        /// stock entry, and ToChargen then falls back to ChargenBestaende.
        /// </summary>
        public Dictionary<string, ChargeBestandItem> CheckedChargen { get; set; }
        /// <summary>
        /// Lowercase serial numbers that have already passed validation, so repeats are not
        /// validated again.
        /// </summary>
        public HashSet<string> CheckedSeriennummern { get; set; }

        public IEnumerable<ChargeBestandItem> ChargenBestaende { get; private set; }

        /// <summary>
        /// Any conversion factor other than 1 selects Umrechnung; a factor of exactly 1 selects
        /// Artikelbestand.
        /// </summary>
        public CollieErfassungMengeMode CollieErfassungMengeMode =>
            _mdePos.MengeUmrechnung != 1 ? CollieErfassungMengeMode.Umrechnung : CollieErfassungMengeMode.Artikelbestand;

        public ColliHelper(
            INavigation nav,
            MdeBelegBuilderBase mdeBuilder,
            MdeBelegPosition mdePos,
            MdeBelegPositionReferenz posRef,
            IEnumerable<ChargeBestandItem> chargeBestanede)
        {
            _nav = nav;
            _mdeBuilder = mdeBuilder;
            _mdePos = mdePos;
            _mdePosRef = posRef.Clone();
            _mdePosRef.Parent = mdePos;
            ChargenBestaende = chargeBestanede;

            _colliCalculator = new MengenCalculatorColli(mdeBuilder, mdePos);
        }

        /// <summary>
        /// Returns null when colli capture does not apply or when a required batch cannot be
        /// narrowed to exactly one.
        /// </summary>
        public async Task<MdeBelegPositionReferenz?> RequestCollies(string userInput)
        {
            if (!IsColliErfassung(_mdeBuilder, _mdePos)) return null;

            // Berechnet die Logik um nach den Kollis zwei Modi zu haben
            //
            // Chargenpflicht, gibt es genau eine Charge / gewicht haben wir eine Charge und müssen nichts mehr tun
            var checkCharge = _mdePos.Chargenpflicht > 0;
            // With batch requirement, exactly one stock entry must have positive stock; e.g. two
            // batches holding 5 and 3 give a count of 2 and the request ends with null.
            if (checkCharge && ChargenBestaende.Count(a => a.Bestand > 0.0m) != 1)
                return null;

            string? charge = null;

            var barcodeResult = BarCodeParser.Parse(userInput, _mdeBuilder.MdeBelegart.GetProperty<string>(KnownBelegartUserDefinedFieldItems.ChargenbarcodeRegex));
            if (barcodeResult.GetGewicht != null)
            {
                // Das Gewicht kommt in die Position
                if (_mdeBuilder.MdeBelegart.Bestandswirkung != 1)
                {
                    // Nimmt nur die Chargen aus der ersten Palette in die Rersevierung
                    var palPos = _mdePosRef.Paletten.FirstOrDefault()?.PalettePosItem;
                    if (palPos != null)
                    {
                        // The first pallet must likewise hold exactly one batch with a positive
                        // quantity, otherwise the request is abandoned.
                        if (checkCharge && palPos.Chargen.Count(a => a.Menge > 0.0m) != 1)
                            return null;

                        if (checkCharge) charge = palPos.Chargen.First(a => a.Menge > 0.0m).Charge;
                    }
                }
            }

            // If the pallet supplied no batch, the single positive stock entry confirmed above
            // becomes the batch.
            if (checkCharge && string.IsNullOrEmpty(charge))
            {
                if (ChargenBestaende.Count(a => a.Bestand > 0.0m) != 1)
                    return null;

                var chargeBest = ChargenBestaende.First(a => a.Bestand > 0.0m);
                charge = chargeBest.Charge;
            }

            return await RequestColliesWithChargeSerienNr(userInput, charge);
        }

        /// <summary>
        /// Returns the updated reference, or null when capture does not apply or the page closes
        /// without a result.
        /// </summary>
        public async Task<MdeBelegPositionReferenz?> RequestColliesWithChargeSerienNr(string? userInput, string? charge = null, string? seriennummer = null)
        {
            if (!IsColliErfassung(_mdeBuilder, _mdePos)) return null;

            _charge = charge;
            _seriennummer = seriennummer;

            // A non-empty batch fixes capture to that batch; without one, every scan must bring
            // its own batch.
            _erfassungMode = CollieErfassungMode.UnlimitedSelf;
            if (_mdePos.Chargenpflicht > 0)
            {
                _erfassungMode = !string.IsNullOrWhiteSpace(charge) ? CollieErfassungMode.Charge : CollieErfassungMode.UnlimitedCharge;

                // Kann es bereits eingescannte Chargen geben, denen nochmal Gewicht zugewiesen wird?
                foreach (var ch in _mdePosRef.Collies.Where(a => !string.IsNullOrEmpty(a.Charge)).Select(a => a.Charge!))
                {
                    // Batches already on the reference are loaded into the cache here, because
                    // ToChargen throws for any package batch missing from CheckedChargen.
                    if (CheckedChargen == null) CheckedChargen = new Dictionary<string, ChargeBestandItem>();
                    if (!CheckedChargen.ContainsKey(ch.ToLower()))
                        await PopulateCheckCharge(ch);
                }
            }

            if (_mdePos.Nachweispflicht > 0)
            {
                _erfassungMode = !string.IsNullOrWhiteSpace(seriennummer) ? CollieErfassungMode.Seriennummer : CollieErfassungMode.UnlimitedSeriennummer;
            }

            // The view model calls HandleUserInput for each entry to turn it into a package, or to
            // reject it.
            var model = new ErfassungColliListViewModel(_nav, _mdeBuilder, _mdePosRef, _erfassungMode, _colliCalculator, charge, seriennummer)
            {
                Title = AppResources.CaptionCollies,
                Subtitle = string.Join(AppResources.TrennzeichenPunkt, new[] { _mdePosRef.Parent.Artikelnummer, _mdePosRef.Parent.Bezeichnung1 }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray()),
                HandleUserInput = HandleUserInput
            };

            // A non-empty initial input is submitted at once, so the scan that opened the page
            // becomes the first package.
            if (!string.IsNullOrWhiteSpace(userInput))
            {
                model.UserInput = userInput;
                model.SubmitUserInputCommand.Execute(null);
            }

            await _nav.PushAsync(new ErfassungColliPage(model));

            // A null result means the page closed without confirming, and the reference is then
            // left unchanged.
            var result = await model.ClosedTask;
            if (result == null) return null;

            await SyncPositionReference(_mdePosRef, (IEnumerable<MdeBelegPositionReferenzColli>)result, charge, seriennummer);

            return _mdePosRef;
        }

        /// <summary>
        /// Yields a package for a valid weight; returns null when no weight can be read or a serial
        /// fails its check, and throws on batch problems.
        /// </summary>
        private async Task<MdeBelegPositionReferenzColli?> HandleUserInput(string userInput)
        {
            var barcodeResult = BarCodeParser.Parse(userInput, _mdeBuilder.MdeBelegart.GetProperty<string>(KnownBelegartUserDefinedFieldItems.ChargenbarcodeRegex));
            // A weight embedded in the barcode wins; otherwise the raw input goes through
            // FormatMengeCurrentCulture, and no value means no package.
            var weight = barcodeResult.GetGewicht ?? userInput.FormatMengeCurrentCulture();
            if (!weight.HasValue) return null;

            // In fixed-batch mode a scanned batch must match the expected one, ignoring case.
            if (_erfassungMode == CollieErfassungMode.Charge && barcodeResult.ContainsKey("Chargenummer") && barcodeResult["Chargenummer"].ToLower() != _charge.ToLower())
            {
                // Belegart Pos wirft bereits in CheckCharge die Exception, wird aber nur für Charge ausgeführt die man auch über eine Charge Liste auswählen kann
                throw new Exception(AppResources.ErrorChargeNotEqualExpectedCharge);
            }

            // Only UnlimitedCharge takes the batch from the barcode; the other modes keep the
            // batch given for the request.
            var tmpCharge = _erfassungMode == CollieErfassungMode.UnlimitedCharge && barcodeResult.ContainsKey("Chargenummer") ?
                barcodeResult["Chargenummer"] : _charge;

            var tmpSerien = _erfassungMode == CollieErfassungMode.UnlimitedSeriennummer && barcodeResult.ContainsKey("Seriennummer") ?
                barcodeResult["Seriennummer"] : _seriennummer;

            // In UnlimitedCharge a scan without a batch is an error, since the package would have
            // no batch.
            if (_erfassungMode == CollieErfassungMode.UnlimitedCharge && !barcodeResult.ContainsKey("Chargenummer"))
                throw new Exception(AppResources.ErrorNoChargeInUserInput);

            if (_erfassungMode == CollieErfassungMode.UnlimitedSeriennummer && !barcodeResult.ContainsKey("Seriennummer"))
                throw new Exception(AppResources.ErrorNoSeriennummerInUserInput);

            // Every package gets a fresh GUID as its GRAI.
            var colli = new MdeBelegPositionReferenzColli { GRAI = Guid.NewGuid().ToString(), Menge = weight, Charge = tmpCharge, Seriennummer = tmpSerien };

            if (!string.IsNullOrWhiteSpace(tmpCharge))
            {
                // A failed batch check throws, unlike a failed serial check, which only drops the
                // scan.
                if (!await CheckCharge(tmpCharge, weight.Value))
                    throw new Exception(AppResources.ErrorChargeNotAllowed);
            }

            if (!string.IsNullOrWhiteSpace(tmpSerien))
            {
                if (!await CheckSeriennummer(tmpSerien))
                    return null;
            }

            return colli;
        }

        /// <summary>
        /// Fills the cache for a batch already on the reference without running validation; the
        /// cached value is null when the stock list has no such batch.
        /// </summary>
        private async Task PopulateCheckCharge(string charge)
        {
            if (CheckedChargen == null) CheckedChargen = new Dictionary<string, ChargeBestandItem>();
            if (CheckedChargen.ContainsKey(charge.ToLower())) return;

            // Der Benutzer kandie auswählen das er über eine liste die charge auswählt
            var chBest = ChargenBestaende.FirstOrDefault(a => a.Charge.ToLower() == charge.ToLower());
            if (chBest != null)
            {
                var chargenDataProvider = new ChargenDataProvider(_nav);
                chBest = await chargenDataProvider.Get(_mdePos.LagerPlatzID, _mdePos.Artikelnummer, _mdePos.AuspraegungID, charge);
            }

            CheckedChargen.Add(charge.ToLower(), chBest);
        }

        /// <summary>
        /// A cached batch returns true without re-validation, so SubmitChargeMenge fires only for
        /// the first package of a batch; e.g. A with 10 is validated, then A with 5 passes at once.
        /// </summary>
        private async Task<bool> CheckCharge(string charge, decimal menge)
        {
            if (CheckedChargen == null) CheckedChargen = new Dictionary<string, ChargeBestandItem>();
            if (CheckedChargen.ContainsKey(charge.ToLower())) return true;

            // Der Benutzer kandie auswählen das er über eine liste die charge auswählt
            var chBest = ChargenBestaende.FirstOrDefault(a => a.Charge.ToLower() == charge.ToLower());
            var chargeloaded = false;
            // Stock entries marked NewItem are not reloaded from the provider and, with
            // chargeloaded false, also skip the SubmitCharge event.
            if (chBest != null && !chBest.NewItem)
            {
                var chargenDataProvider = new ChargenDataProvider(_nav);
                chBest = await chargenDataProvider.Get(_mdePos.LagerPlatzID, _mdePos.Artikelnummer, _mdePos.AuspraegungID, charge);
                chargeloaded = true;
            }

            if (chBest == null)
            {
                return false;
            }

            // The checks run in order: article and batch, position and batch, then the submit
            // events; the first failure returns false.
            var valid = await _mdeBuilder.Validator.Validate(new Tuple<ArtikelItem, ChargeBestandItem>(_mdePos.ArtikelItem!, chBest));
            if (!valid) return false;
            valid = await _mdeBuilder.Validator.Validate(new Tuple<MdeBelegPosition, ChargeBestandItem>(_mdePos, chBest));
            if (!valid) return false;

            if (chargeloaded && !await _mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitCharge, chBest.Charge, _mdePos))
            {
                return false;
            }

            if (!await _mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitChargeMenge, menge.ToString(), _mdePos))
            {
                return false;
            }

            // Only a batch that passed every check is cached.
            CheckedChargen.Add(charge.ToLower(), chBest);

            return true;
        }

        /// <summary>
        /// Validates a serial against the position and the SubmitSeriennummer event, caching it in
        /// lowercase only on success.
        /// </summary>
        private async Task<bool> CheckSeriennummer(string seriennummer)
        {
            if (CheckedSeriennummern == null) CheckedSeriennummern = new HashSet<string>();
            if (CheckedSeriennummern.Contains(seriennummer.ToLower()))
                return true;


            var serienItem = new SeriennummerItem
            {
                Artikelnummer = _mdePos.Artikelnummer,
                AuspraegungId = _mdePos.AuspraegungID,
                Seriennummer = seriennummer,
            };

            var valid = await _mdeBuilder.Validator.Validate(new Tuple<MdeBelegPosition, SeriennummerItem>(_mdePos, serienItem));
            if (!valid) return false;
            if (!await _mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitSeriennummer, seriennummer, _mdePos)) return false;

            CheckedSeriennummern.Add(seriennummer.ToLower());
            return true;
        }

        /// <summary>
        /// Merges the confirmed packages into the reference, then rebuilds the batch and serial
        /// rows, the package count and both quantities, and finally requests analyses per batch.
        /// </summary>
        private async Task SyncPositionReference(
            MdeBelegPositionReferenz mdePosRef,
            IEnumerable<MdeBelegPositionReferenzColli> collies,
            string? charge = null,
            string? serienNr = null
        )
        {
            switch (_erfassungMode)
            {
                case CollieErfassungMode.UnlimitedSelf:
                case CollieErfassungMode.UnlimitedCharge:
                case CollieErfassungMode.UnlimitedSeriennummer:
                    // The unlimited modes replace every package already on the reference.
                    mdePosRef.Collies.Clear();
                    break;

                case CollieErfassungMode.Charge:
                    // Fixed-batch mode removes only the packages and batch rows of that batch,
                    // ignoring case, and keeps the others.
                    mdePosRef.Collies.RemoveAll(a => !string.IsNullOrWhiteSpace(a.Charge) && a.Charge?.ToLower() == charge?.ToLower());
                    mdePosRef.Chargen.RemoveAll(a => a.Charge.ToLower() == charge?.ToLower());
                    break;

                case CollieErfassungMode.Seriennummer:
                    mdePosRef.Collies.RemoveAll(a => !string.IsNullOrWhiteSpace(a.Seriennummer) && a.Seriennummer?.ToLower() == serienNr?.ToLower());
                    break;
            }

            var setSrv = Startup.ServiceProvider.GetService<ISettingsService>();

            var mePosBasisMenge = MengeneinheitenData.Get(
                setSrv.LocalConnection,
                null,
                _mdePos.MengeBasiseinheit);

            var mePosMenge = MengeneinheitenData.Get(
                setSrv.LocalConnection,
                null,
                _mdePos.Mengeneinheit);

            // Hier werden die neuen Kollis hinzugefügt
            mdePosRef.Collies.AddRange(collies);
            // Batch rows are built from every package now on the reference, not only the new ones.
            mdePosRef.Chargen.AddRange(ToChargen(mdePosRef.Collies, mePosBasisMenge));
            mdePosRef.Serien.AddRange(ToSerien(mdePosRef.Collies));
            // Writes the package count into the parent's field; e.g. three packages give 3. The
            // field must already exist on the parent.
            mdePosRef.Parent.UserDefinedFields["USER_ColliAnzahl"].Value = mdePosRef.Collies.Count;

            // Hier werden die Mengen berechnet
            if (mdePosRef.Collies.Count == 0)
            {
                // Menge und MengeBasis zurück setzen
                mdePosRef.MengeBasis = 0.0m;
                mdePosRef.Menge = 0.0m;
                return;
            }

            // This calculated base quantity feeds GetMenge on the next lines before the base
            // quantity is replaced below.
            mdePosRef.MengeBasis = _colliCalculator.GetMengeBasis(mdePosRef.Collies);

            // The target position's calculator is preferred; otherwise a new one is built from the
            // article.
            var mengenCalc = (_mdePos.SollBelegPosition?.MengenCalculator ?? new MengenCalculator(_mdePos.ArtikelItem!));
            mdePosRef.Menge = mengenCalc.GetMenge(mdePosRef.MengeBasis.GetValueOrDefault(), _mdePos.MengeArt.GetValueOrDefault(), false);
            // The base quantity is overwritten from all packages now on the reference. For a weight
            // unit it is their summed weight, e.g. 12.5 + 7.5 = 20. Otherwise it is the package
            // count, e.g. 2.
            mdePosRef.MengeBasis = mePosBasisMenge.IstGewichtseinheit ?
                mdePosRef.Collies.Sum(a => a.Menge.GetValueOrDefault()) : mdePosRef.Collies.Count();
            // When the document unit is a weight unit, the document quantity is also the summed
            // weight of all packages on the reference, e.g. 20.
            if(mePosMenge.IstGewichtseinheit) mdePosRef.Menge = mdePosRef.Collies.Sum(a => a.Menge.GetValueOrDefault());

            // Es werden die Chargenanalyse Positionsreferenzen abgearbeitet
            foreach (var ch in mdePosRef.Chargen)
            {
                // Analyses are requested one batch row after another, each awaited in turn.
                var analysen = (await new ChargenAnalysenHelper().RequestChargenAnalysen(_nav, _mdeBuilder, _mdePos, ch, false));
                ch.Analysen = analysen?.ToList();
            }
        }

        /// <summary>
        /// Groups packages by lowercase batch. With a weight base unit each row sums the weights;
        /// otherwise each package counts 1. E.g. A 12.5, A 7.5 and B 5 give A 20 and B 5 in kg, or
        /// A 2 and B 1 in pieces.
        /// </summary>
        private List<MdeBelegPositionReferenzCh> ToChargen(List<MdeBelegPositionReferenzColli> collies, MengeneinheitenItem meBasis)
        {
            var idx = 1;
            var chargenDict = new Dictionary<string, MdeBelegPositionReferenzCh>();

            // Modes without a batch produce no rows.
            if (_erfassungMode == CollieErfassungMode.Charge) _mdePosRef.Chargen.RemoveAll(a => a.Charge.ToLower() == _charge.ToLower());
            else if(_erfassungMode == CollieErfassungMode.UnlimitedCharge) _mdePosRef.Chargen.Clear();
            else return new List<MdeBelegPositionReferenzCh>();

            foreach (var item in collies.Where(a => !string.IsNullOrWhiteSpace(a.Charge)))
            {
                var menge = meBasis.IstGewichtseinheit ? item.Menge : idx;
                if (chargenDict.ContainsKey(item.Charge!.ToLower()))
                    chargenDict[item.Charge!.ToLower()].Menge += menge;
                else
                {
                    // Each batch met for the first time must already be in the cache, which is
                    // filled at request start and by CheckCharge.
                    if (!CheckedChargen.ContainsKey(item.Charge.ToLower()))
                        throw new ArgumentException("Oops, Checked chargen does not contain Charge '" + item.Charge.ToLower() + "'");

                    var itemCheckedCharge = CheckedChargen[item.Charge.ToLower()];
                    if (itemCheckedCharge == null)
                    {
                        // A null cache entry falls back to the stock list; if that also has no
                        // match, the batch gets no row.
                        itemCheckedCharge = ChargenBestaende.FirstOrDefault(a => a.Charge.ToLower() == item.Charge.ToLower());
                    }

                    if (itemCheckedCharge != null)
                    {
                        MdeBelegPositionReferenzCh charge = new MdeBelegPositionReferenzCh
                        {
                            Charge = itemCheckedCharge.Charge,
                            Menge = menge,
                            Verfallsdatum = itemCheckedCharge.Verfallsdatum
                        };
                        chargenDict.Add(item.Charge.ToLower(), charge);
                    }
                }
            }

            return chargenDict.Values.ToList();
        }

        /// <summary>
        /// Produces one serial row per package that carries a serial, with no grouping; modes
        /// without a serial produce none.
        /// </summary>
        private List<MdeBelegPositionReferenzSn> ToSerien(IEnumerable<MdeBelegPositionReferenzColli> collies)
        {
            var serien = new List<MdeBelegPositionReferenzSn>();

            if (_erfassungMode == CollieErfassungMode.Seriennummer) _mdePosRef.Serien.RemoveAll(a => a.Seriennummer.ToLower() == _seriennummer.ToLower());
            else if (_erfassungMode == CollieErfassungMode.UnlimitedSeriennummer) _mdePosRef.Serien.Clear();
            else return serien;

            return collies
            .Where(a => !string.IsNullOrWhiteSpace(a.Seriennummer))
            .Select(a => new MdeBelegPositionReferenzSn { Seriennummer = a.Seriennummer })
            .ToList();
        }
    }
}
