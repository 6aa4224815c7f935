/*
 * Checks a pallet's release status against the document type's FreigabeStatusZulaessigModus
 * bitmask. Mode 0 turns the check off, and a status whose bit is set passes. Any other status
 * gives an error. For a blocked (Gesperrt) pallet, the block reason is loaded through
 * PalettenService, and when its Bezeichnung is not blank it is attached to the error as an extra
 * argument.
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
using belnetor.Mde.Next.Resources;
using Microsoft.Extensions.Configuration;

namespace belnetor.Mde.Next.Validators {
	public class PaletteFreigabeStatusValidators : IAsyncValidator<PalettenItem> {
		public async Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, PalettenItem item) {
			return await ValidateIntern(mdeBuilder, item);
		}

		private async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, PalettenItem palItem) {

			if (mdeBuilder.MdeBelegart.FreigabeStatusZulaessigModus == 0)
				return new ValidationMessage(ValidationMessageType.None);

			// A missing status is taken as 0 before the cast, so it follows whatever branch that
			// value reaches in FreigabeStatusAllowed.
			if (FreigabeStatusAllowed((FreigabeStatus)palItem.FreigabeStatus.GetValueOrDefault(), mdeBuilder.MdeBelegart.FreigabeStatusZulaessigModus))
				return new ValidationMessage(ValidationMessageType.None);

			if (palItem.FreigabeStatus.GetValueOrDefault() == (short)FreigabeStatus.Gesperrt) {
				var palService = new PalettenService(null);
				// The reason is looked up by the pallet's Versandeinheit and Belegjahr. A null
				// result or a blank Bezeichnung falls through to the plain error below.
				var details = await palService.GetSperrgrund(palItem.Versandeinheit, palItem.Belegjahr);
				if (details != null && !string.IsNullOrWhiteSpace(details.Bezeichnung)) {
					return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorFreigabeStatusNichtZulaessigVE, (FreigabeStatus)palItem.FreigabeStatus.GetValueOrDefault(), palItem.CollectionKey), details.Bezeichnung);
				}
			}

			return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorFreigabeStatusNichtZulaessigVE, (FreigabeStatus)palItem.FreigabeStatus.GetValueOrDefault(), palItem.CollectionKey));
		}

		/// <summary>
		/// The mode bits are 1 for Gesperrt, 2 for Fehlerhaft, 4 for Geprueft and 8 for Retoure.
		/// Undefiniert and any unlisted value are never allowed. Example: mode 5 (1|4) allows
		/// Gesperrt and Geprueft and rejects Fehlerhaft.
		/// </summary>
		private bool FreigabeStatusAllowed(FreigabeStatus freigabeStatus, short freigabeStatusZulaessigModus) {
			switch (freigabeStatus) {
				case FreigabeStatus.Undefiniert:
					return false;
				case FreigabeStatus.Fehlerhaft:
					return ((freigabeStatusZulaessigModus & 2) == 2);
				case FreigabeStatus.Geprueft:
					return ((freigabeStatusZulaessigModus & 4) == 4);
				case FreigabeStatus.Gesperrt:
					return ((freigabeStatusZulaessigModus & 1) == 1);
				case FreigabeStatus.Retoure:
					return ((freigabeStatusZulaessigModus & 8) == 8);
				default:
					return false;
			}
		}
	}
}
