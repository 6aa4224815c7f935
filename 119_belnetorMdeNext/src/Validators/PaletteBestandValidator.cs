/*
 * Uses the document type's PruefPalInBest setting to decide whether a pallet's stock flag
 * (IstInBestandBool) gives no result, a confirmation, an error or an info. The setting is cast
 * straight onto a private enum, so 0 disables the check, 1 to 3 react when the pallet is not in
 * stock, and 4 to 6 react when it is. A value outside that range throws instead of passing.
 */
using System;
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
using belnetor.Mde.Next.Resources;
using Microsoft.Extensions.Configuration;

namespace belnetor.Mde.Next.Validators {
	public class PaletteBestandValidator : IAsyncValidator<PalettenItem> {
		public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, PalettenItem item) {
			return Task.FromResult(ValidateIntern(mdeBuilder, item));
		}

		/// <summary>
		/// The members take the implicit values 0 to 6, and the setting is cast onto them by value,
		/// so reordering or inserting members changes what every stored setting means.
		/// </summary>
		private enum PruefPalInBestand {
			Keine,
			NotInBestandConfirm,
			NotInBestandError,
			NotInBestandInfo,
			InBestandConfirm,
			InBestandError,
			InBestandInfo
		}

		private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBelegBuilder, PalettenItem pal) {
			// An undefined value throws ArgumentException. A null setting makes Enum.IsDefined
			// itself throw.
			if (Enum.IsDefined(typeof(PruefPalInBestand), mdeBelegBuilder.MdeBelegart.PruefPalInBest) == false)
				throw new ArgumentException("PruefPalInBest invalid!");

			// Example: a setting of 2 maps to NotInBestandError, so a pallet whose
			// IstInBestandBool is false returns an Error.
			var retValue = (PruefPalInBestand)mdeBelegBuilder.MdeBelegart.PruefPalInBest.Value;
			switch (retValue) {
				case PruefPalInBestand.Keine:
					return new ValidationMessage(ValidationMessageType.None);
				case PruefPalInBestand.NotInBestandConfirm:
					if (!pal.IstInBestandBool)
						return new ValidationMessage(ValidationMessageType.Confirm, string.Format(AppResources.ConfirmationPaletteNotInBestand, pal.CollectionKey) + "\n" + AppResources.ConfirmationContinue);
					// When the condition does not hold, the break falls through to the final None
					// result.
					break;
				case PruefPalInBestand.NotInBestandError:
					if (!pal.IstInBestandBool)
						return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorPaletteNotInBestand, pal.CollectionKey));
					break;
				case PruefPalInBestand.NotInBestandInfo:
					if (!pal.IstInBestandBool)
						return new ValidationMessage(ValidationMessageType.Info, string.Format(AppResources.ErrorPaletteNotInBestand, pal.CollectionKey));
					break;
				case PruefPalInBestand.InBestandConfirm:
					if (pal.IstInBestandBool)
						return new ValidationMessage(ValidationMessageType.Confirm, string.Format(AppResources.ConfirmationPaletteInBestand, pal.CollectionKey) + "\n" + AppResources.ConfirmationContinue);
					break;
				case PruefPalInBestand.InBestandError:
					if (pal.IstInBestandBool)
						return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorPaletteInBestand, pal.CollectionKey));
					break;
				case PruefPalInBestand.InBestandInfo:
					if (pal.IstInBestandBool)
						return new ValidationMessage(ValidationMessageType.Info, string.Format(AppResources.ErrorPaletteInBestand, pal.CollectionKey));
					break;
			}

			return new ValidationMessage(ValidationMessageType.None);
		}
	}
}
