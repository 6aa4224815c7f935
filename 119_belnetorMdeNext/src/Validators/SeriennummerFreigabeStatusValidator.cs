/*
 * Checks the release status of the serial number in Item2 against the document type's
 * FreigabeStatusZulaessigModus bitmask. The article in Item1 is not consulted. Serial numbers
 * marked NewItem and a mode of 0 both pass without checking. For a blocked (Gesperrt) serial
 * number, the block reason is loaded through SeriennummerService, and when its Bezeichnung is not
 * blank it is attached to the error as an extra argument.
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
	public class SeriennummerFreigabeStatusValidator : IAsyncValidator<Tuple<ArtikelItem, SeriennummerItem>> {
		public async Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, Tuple<ArtikelItem, SeriennummerItem> item) {
			return await ValidateIntern(mdeBuilder, item.Item2);
		}

		private async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, SeriennummerItem seriennummer) {

			// This check comes before the mode is read, so a new serial number passes even when no
			// status would be allowed.
			if (seriennummer.NewItem)
				return new ValidationMessage(ValidationMessageType.None);

			if (mdeBuilder.MdeBelegart.FreigabeStatusZulaessigModus == 0)
				return new ValidationMessage(ValidationMessageType.None);

			// A missing status is taken as 0 before the cast and then judged by
			// FreigabeStatusAllowed like any other value.
			if (FreigabeStatusAllowed((FreigabeStatus)seriennummer.Freigabestatus.GetValueOrDefault(), mdeBuilder.MdeBelegart.FreigabeStatusZulaessigModus))
				return new ValidationMessage(ValidationMessageType.None);

			if (seriennummer.Freigabestatus.GetValueOrDefault() == (short)FreigabeStatus.Gesperrt) {
				var seriennummerService = new SeriennummerService(null);
				// The reason is looked up by Artikelnummer, AuspraegungId and Seriennummer. A null
				// result or a blank Bezeichnung leads to the plain error below.
				var details = await seriennummerService.GetSperrgrund(seriennummer.Artikelnummer, seriennummer.AuspraegungId, seriennummer.Seriennummer);
				if (details != null && !string.IsNullOrWhiteSpace(details.Bezeichnung)) {
					return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorFreigabeStatusNichtZulaessig, (FreigabeStatus)seriennummer.Freigabestatus.GetValueOrDefault()), details.Bezeichnung);
				}
			}

			// Unlike the pallet check, the message is formatted with the status alone and carries
			// no item key.
			return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorFreigabeStatusNichtZulaessig, (FreigabeStatus)seriennummer.Freigabestatus.GetValueOrDefault()));
		}

		/// <summary>
		/// The mode bits are 1 for Gesperrt, 2 for Fehlerhaft, 4 for Geprueft and 8 for Retoure.
		/// Undefiniert and unlisted values are never allowed. Example: mode 10 (2|8) allows
		/// Fehlerhaft and Retoure and rejects Gesperrt.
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
