/*
 * Reads a mode from the document type's property 10024 and checks whether the pallet, identified
 * by Versandeinheit and Belegjahr, has scanned positions that belong to a different MDE document.
 * Mode 0 skips the check, and mode 1 asks for confirmation when such positions exist. Any other
 * nonzero mode makes them an error.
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
using System.Linq;
using belnetor.Mde.Next.Resources;
using Microsoft.Extensions.Configuration;

namespace belnetor.Mde.Next.Validators {
	public class PaletteTmpGesscannetValidator : IAsyncValidator<PalettenItem> {
		public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, PalettenItem item) {
			// The inner task is returned directly rather than awaited here.
			return ValidateIntern(mdeBuilder, item);
		}

		private async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBelegBuilder, PalettenItem pal) {

			var mode = mdeBelegBuilder.MdeBelegart.GetProperty<short>(10024);
			if (mode == 0)
				return new ValidationMessage(ValidationMessageType.None);

			var service = new MdeBelegService(null);
			var posns = await service.GetGescanntePositionen4Versandeinheit(pal.Versandeinheit, pal.Belegjahr);

			var mdeBelId = mdeBelegBuilder.MdeBeleg.MdeBelID;
			// Passes when every returned position carries this document's MdeBelID, and also when
			// the list is empty.
			if (!posns.Any(a => !(a.MdeBelID == mdeBelId))) {
				return new ValidationMessage(ValidationMessageType.None);
			}

			if (mode == 1) {
				// The pallet is shown as "Versandeinheit:Belegjahr" in the message, followed by
				// the continue prompt on its own line.
				return new ValidationMessage(ValidationMessageType.Confirm, string.Format(AppResources.ErrorPaletteTmpGescannt + "\n" + AppResources.ConfirmationContinue, string.Format("{0}:{1}", pal.Versandeinheit, pal.Belegjahr)));
			}

			// The null-coalesce gives string.Format a non-null format string, since a null format
			// would throw.
			return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorPaletteTmpGescannt ?? "", string.Format("{0}:{1}", pal.Versandeinheit, pal.Belegjahr)));
		}
	}
}
