/*
 * Unless the document type allows several pallets in one document, rejects a pallet position when
 * the current document already holds a pallet position with the same Versandeinheit, Belegjahr and
 * StID. The search runs over the document's flattened positions, and the result comes back as a
 * completed task.
 */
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
	public class PalettePosSingletoneValidator : IAsyncValidator<PalettenPosItem> {
		public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, PalettenPosItem item) {
			return Task.FromResult(ValidateIntern(mdeBuilder, item));
		}

		private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, PalettenPosItem item) {
			if (mdeBuilder.MdeBelegart.MehrfachePalettenInBelegZulaessigBool)
				return new ValidationMessage(ValidationMessageType.None);

			var mdeBeleg = mdeBuilder.MdeBeleg;

			// Positions without a pallet position are skipped. A match needs all three keys equal,
			// so the same Versandeinheit with a different Belegjahr or StID is not a duplicate.
			var pal = mdeBeleg.PositionenFlattern().Where(p => p.PalettenPosItem != null).Select(p => p.PalettenPosItem).FirstOrDefault(pp => pp.Versandeinheit == item.Versandeinheit && pp.Belegjahr == item.Belegjahr && pp.StID == item.StID);
			if (pal != null)
				return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorPaletteBereitsInBeleg, item.CollectionKey));

			return new ValidationMessage(ValidationMessageType.None);
		}
	}
}
