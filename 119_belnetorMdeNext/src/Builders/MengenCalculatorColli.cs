/*
 * Converts an article's quantities to and from colli, a package unit whose quantity type the
 * article names in its user field USER_MengeArtColli, and works out how many colli are still
 * missing. The constructor resolves that quantity type to a MengenartItem and a
 * MengeneinheitenItem from the local database. If any step fails, both stay null and the methods
 * give 0, null or false. Conversions pass through a base quantity: GetMengeBasis and
 * MengenCalculator turn counts or weights into it, and GetMenge turns it back into colli, which
 * GetRestMenge then reduces.
 */
using belnetor.Extensions.Data;
using System.Collections.Generic;
using System.Linq;
using belnetor.Extensions.Data.FromSage;
using System;
using belnetor.Mde.Next.Data;
using Microsoft.Extensions.DependencyInjection;
namespace belnetor.Mde.Next.Builders
{
    public class MengenCalculatorColli
    {
        private MengeneinheitenItem _mengeneinheitenItem;

        public MengeneinheitenItem MengeneinheitenItem
        { 
            get => _mengeneinheitenItem; 
            private set => _mengeneinheitenItem = value; 
        }
        private const string MengeArtColli = "USER_MengeArtColli";

        private readonly MdeBelegBuilderBase _mdeBuilder;
        private readonly MdeBelegPosition _mdePos;
        private readonly MengenartItem _meItem;

        /// <summary>
        /// False while no unit was resolved, so callers can ask even when the article has no colli
        /// setting.
        /// </summary>
        public bool IsMengeGewicht { get => _mengeneinheitenItem != null && _mengeneinheitenItem.IstGewichtseinheit; }

        /// <summary>
        /// Each failed check returns early and leaves _meItem and _mengeneinheitenItem null. The
        /// user field must hold a short that is a defined ArtikelMengenart value.
        /// </summary>
        public MengenCalculatorColli(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos)
        {
            _mdeBuilder = mdeBuilder;
            _mdePos = mdePos;

            if (_mdePos == null)
            {
                return;
            }
            if(_mdePos.ArtikelItem == null)
            {
                return;
            }
            var set = Startup.ServiceProvider.GetService<Data.Services.ISettingsService>();
            if (!_mdePos.ArtikelItem.UserDefinedFields.Contains(MengeArtColli))
            {
                return;
            }

            if (!_mdePos.ArtikelItem.UserDefinedFields[MengeArtColli].GetValue<short>().HasValue)
            {
                return;
            }
            if (!Enum.IsDefined(typeof(ArtikelMengenart), _mdePos.ArtikelItem.UserDefinedFields[MengeArtColli].GetValue<short>()))
            {
                return;
            }
            var mengenart = (ArtikelMengenart)_mdePos.ArtikelItem.UserDefinedFields[MengeArtColli].GetValue<short>().Value;

            _meItem = new MengenCalculator(_mdePos.ArtikelItem).GetMengenItem(mengenart);
            _mengeneinheitenItem = MengeneinheitenData.Get(set.LocalConnection, null, _meItem.Me);
        }

        /// <summary>
        /// Converts menge from the given quantity type to the base quantity and then into colli. A
        /// partial package counts as a whole one, so 2.3 colli gives 3.
        /// </summary>
        public int GetAnzahlCollies(decimal menge, ArtikelMengenart mengenart)
        {
            if (_mdePos?.ArtikelItem == null)
            {
                return 0;
            }
            if (_meItem == null)
            {
                return 0;
            }
            var ueberliefert = new MengenCalculator(_mdePos.ArtikelItem);

            var mengeBasis = ueberliefert.GetMengeBasis(menge, mengenart);

            return (int)Math.Ceiling(ueberliefert.GetMenge(mengeBasis, _meItem.Mengeart, true));
        }

        public decimal? GetMenge(decimal mengeBasis)
        {
            if (_mdePos?.ArtikelItem == null)
            {
                return null;
            }
            if (_meItem == null)
            {
                return null;
            }
            decimal mengeCalc = mengeBasis / _meItem.Umrechnung;
            // Non-weight units count whole packages, so any fractional remainder rounds up: 2.5
            // becomes 3.
            if (!_mengeneinheitenItem.IstGewichtseinheit)
            {
                if ((mengeCalc - Math.Truncate(mengeCalc)) > 0.0M)
                {
                    mengeCalc = Math.Ceiling(mengeCalc);
                }
            }
            // Weight units keep the fraction, rounded to Nks decimals: 25 base with Umrechnung 10
            // and Nks 1 gives 2.5.
            mengeCalc = Math.Round(mengeCalc, (int)_meItem.Nks);
            return mengeCalc;
        }

        public decimal? GetMengeBasis(IEnumerable<MdeBelegPositionReferenzColli> collies)
        {
            if (_mengeneinheitenItem == null)
            {
                return null;
            }
            // Weight units add up each colli's own Menge, with a missing value counted as zero;
            // other units count one per colli.
            var menge = _mengeneinheitenItem.IstGewichtseinheit ? collies.Sum(a => a.Menge.GetValueOrDefault()) : collies.Count();
            var ueberliefert = new MengenCalculator(_mdePos.ArtikelItem);
            return ueberliefert.GetMengeBasis(menge, _meItem.Mengeart);
        }

        /// <summary>
        /// Colli still missing for the position: the required base quantity expressed in colli,
        /// minus the reference's collies and the passed ones.
        /// </summary>
        public decimal? GetRestMenge(decimal? mengeBasisRequired, MdeBelegPositionReferenz posRef, IEnumerable<MdeBelegPositionReferenzColli> collies)
        {
            if (_mengeneinheitenItem == null)
            {
                return null;
            }
            var pos = _mdePos.SollBelegPosition == null ? _mdePos : _mdePos.SollBelegPosition;
            var calc = pos.MengenCalculator;
            // Without a target position, the caller must supply the required amount.
            if(_mdePos.SollBelegPosition == null && !mengeBasisRequired.HasValue)
            {
                return null;
            }

            if(!mengeBasisRequired.HasValue && _mdePos.SollBelegPosition != null)
            {
                // Otherwise the target's remaining quantity, in its own quantity type, becomes the
                // required base quantity.
                mengeBasisRequired = calc.GetMengeBasis(_mdePos.SollBelegPosition.RestMenge.GetValueOrDefault(), pos.MengeArt.GetValueOrDefault());
            }
            // When the target is a position of this document, this position's own base quantity is
            // added to the requirement.
            if (_mdeBuilder.MdeBeleg.Positionen.Contains(pos))
            {
                mengeBasisRequired += _mdePos.MengeBasis.GetValueOrDefault();
            }

            var collieList = new List<MdeBelegPositionReferenzColli>();
            collieList.AddRange(posRef.Collies);
            // Reference collies whose charge or serial number also appears in collies, compared
            // ignoring case, are dropped so they are not subtracted twice below.
            collieList.RemoveAll(_ => !string.IsNullOrWhiteSpace(_.Charge) && collies.Any(c => c.Charge?.ToLower() == _.Charge.ToLower()));
            collieList.RemoveAll(_ => !string.IsNullOrWhiteSpace(_.Seriennummer) && collies.Any(c => c.Seriennummer?.ToLower() == _.Seriennummer.ToLower()));

            var restMenge = GetMenge(mengeBasisRequired.GetValueOrDefault());
            // Example: required base 100 with Umrechnung 10 gives 10 colli; with 2 remaining
            // reference collies and 2 passed ones, a counted unit leaves 6. Weights are scaled by
            // Umrechungsfaktor, and the sum skips collies without Menge.
            if (_mengeneinheitenItem.IstGewichtseinheit)
            {
                restMenge -= collieList.Sum(a => a.Menge * _mengeneinheitenItem.Umrechungsfaktor);
                restMenge -= collies.Sum(a => a.Menge * _mengeneinheitenItem.Umrechungsfaktor);
            }
            else
            {
                restMenge -= collieList.Count;
                restMenge -= collies.Count();
            }
            return restMenge;
        }
    }
}
