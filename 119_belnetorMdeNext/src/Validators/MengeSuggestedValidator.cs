/*
 * Checks an entered quantity (Item2) against the document type's maximum and against the
 * position's current suggested quantity, in a way chosen by MengeAenderbarModus: 0 demands
 * equality, 2 rejects more than the suggestion, 3 rejects less, and 1 passes while no suggestion
 * mode is set. The error text depends on which source the current suggestion comes from. When the
 * current suggestion base is zero, the code may switch the position's current suggestion to
 * another source for the comparison and switches it back before returning. The work is synchronous
 * and is wrapped in an already completed task.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

using Plugin.Connectivity;
using Xamarin.Forms;
using Newtonsoft.Json;

using belnetor.Extensions.Data;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;

using Dapper;
using System.Linq;
using belnetor.Mde.Next.Resources;
using Microsoft.Extensions.Configuration;

namespace belnetor.Mde.Next.Validators {
	public class MengeSuggestedValidator : IAsyncValidator<Tuple<MdeBelegPosition, decimal?>> {

		public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, decimal?> item) {
			return Task.FromResult(ValidateIntern(mdeBuilder, item));
		}

		private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, decimal?> item) {
			// A MaxMenge of zero or less turns the cap off. A null Item2 never trips it, because a
			// lifted comparison with null is false. Example: MaxMenge 10 with 12 entered gives an
			// error; MaxMenge 0 with 12 entered goes on.
			if (mdeBuilder.MdeBelegart.MaxMenge > 0 && item.Item2 > mdeBuilder.MdeBelegart.MaxMenge) 
				return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorMengeMaxMengeLowerThanSuggested);

			var modeOnSave = mdeBuilder.MdeBelegart.MengeAenderbarModus;

			var position = item.Item1;
			// In mode 1, a position that has no suggestion mode set passes at once. Any other mode
			// value still goes through the base check below.
			if (modeOnSave == 1 && position.MengeBasisSuggestions.CurrentSuggestionMengeMode == MengeVorschlagMode.Unset)
				return new ValidationMessage(ValidationMessageType.None);

			var oldSuggestedMode = MengeVorschlagMode.Unset;
			// A zero base only goes on when the current source is SuggestedLagerbestandKomm and
			// some other source holds a positive value. Every other zero-base case passes.
			if (position.MengeBasisSuggestions.CurrentSuggestionMengeBasis == 0) {
				if (position.MengeBasisSuggestions.CurrentSuggestionMengeMode == MengeVorschlagMode.SuggestedLagerbestandKomm && position.MengeBasisSuggestions.Any(a => a.Key != MengeVorschlagMode.SuggestedLagerbestandKomm && a.Value > 0)) {
					// The original mode is saved so the restore step at the end can undo the
					// switch below. Unset stays the marker for "no switch made".
					oldSuggestedMode = position.MengeBasisSuggestions.CurrentSuggestionMengeMode;
					var seggestionen = position.MengeBasisSuggestions;

					// Takes the smallest positive suggestion. The Any check above ensures one
					// exists, so FirstOrDefault is not left with a default entry here. Example:
					// values 8 and 3 select the key holding 3.
					var firstBestSuggest = seggestionen.Where(a => a.Value > 0).OrderBy(a => a.Value).FirstOrDefault();
					position.MengeBasisSuggestions.SetCurrentSuggestion(firstBestSuggest.Key);
				}
				else
					return new ValidationMessage(ValidationMessageType.None);
			}
			string message = null;
			// A null quantity counts as 0 from here on.
			var menge = item.Item2.GetValueOrDefault();
			var suggestedMenge = position.MengeBasisSuggestions.CurrentSuggestionMenge(position.MengenCalculator, position.MengeArt);

			// Mode 0: any difference is an error. Example: suggested 5 and entered 4 gives the
			// message for the current source. A source with no case leaves message null, and the
			// check passes.
			if (modeOnSave == 0 && suggestedMenge != menge) {
				switch (position.MengeBasisSuggestions.CurrentSuggestionMengeMode) {
					case MengeVorschlagMode.SuggestedMaxMenge:
						message = AppResources.ErrorMengeMaxMengeNotEqualThanSuggested;
						break;
					case MengeVorschlagMode.ScanedMenge:
						message = AppResources.ErrorMengeScannedNotEqualThanSuggested;
						break;
					case MengeVorschlagMode.SollRestMenge:
						message = AppResources.ErrorMengeSollRestNotEqualThanSuggested;
						break;
					case MengeVorschlagMode.SuggestedLagerbestandKomm:
						message = AppResources.ErrorMengeLagerbestandNotEqualThanSuggested;
						break;
					case MengeVorschlagMode.SuggestedArtikelConfigKomm:
						message = AppResources.ErrorMengeArtikelConfigNotEqualThanSuggested;
						break;
				}
			}

			// Mode 2 only rejects quantities above the suggestion. Example: suggested 5 and
			// entered 6 is an error, while 4 passes.
			if (modeOnSave == 2 && suggestedMenge < menge) {
				switch (position.MengeBasisSuggestions.CurrentSuggestionMengeMode) {
					case MengeVorschlagMode.SuggestedMaxMenge:
						message = AppResources.ErrorMengeMaxMengeLowerThanSuggested;
						break;
					case MengeVorschlagMode.ScanedMenge:
						message = AppResources.ErrorMengeScannedLowerThanSuggested;
						break;
					case MengeVorschlagMode.SollRestMenge:
						message = AppResources.ErrorMengeSollRestLowerThanSuggested;
						break;
					case MengeVorschlagMode.SuggestedLagerbestandKomm:
						message = AppResources.ErrorMengeLagerbestandLowerThanSuggested;
						break;
					case MengeVorschlagMode.SuggestedArtikelConfigKomm:
						message = AppResources.ErrorMengeArtikelConfigLowerThanSuggested;
						break;
				}
			}

			// Mode 3 only rejects quantities below the suggestion. Example: suggested 5 and
			// entered 4 is an error, while 6 passes.
			if (modeOnSave == 3 && suggestedMenge > menge) {
				switch (position.MengeBasisSuggestions.CurrentSuggestionMengeMode) {
					case MengeVorschlagMode.SuggestedMaxMenge:
						message = AppResources.ErrorMengeMaxMengeGreaterThanSuggested;
						break;
					case MengeVorschlagMode.ScanedMenge:
						message = AppResources.ErrorMengeScannedGreaterThanSuggested;
						break;
					case MengeVorschlagMode.SollRestMenge:
						message = AppResources.ErrorMengeSollRestGreaterThanSuggested;
						break;
					case MengeVorschlagMode.SuggestedLagerbestandKomm:
						message = AppResources.ErrorMengeLagerbestandGreaterThanSuggested;
						break;
					case MengeVorschlagMode.SuggestedArtikelConfigKomm:
						message = AppResources.ErrorMengeArtikelConfigGreaterThanSuggested;
						break;
				}

			}

			// Restores the suggestion that was switched above, so the position leaves validation
			// with the source it came in with. Both returns below come after this step.
			if (oldSuggestedMode != MengeVorschlagMode.Unset)
				position.MengeBasisSuggestions.SetCurrentSuggestion(oldSuggestedMode);

			if (!string.IsNullOrWhiteSpace(message))
				return new ValidationMessage(ValidationMessageType.Error, message);

			return new ValidationMessage(ValidationMessageType.None);
		}
	}

}
