/*
 * Rejects a pallet that is inactive or marked as deleted, putting its CollectionKey into the
 * message. Inactivity is checked first, so a pallet that is both inactive and deleted reports only
 * the inactive error. The result comes back as a completed task.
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
using belnetor.Mde.Next.Resources;
using Microsoft.Extensions.Configuration;

namespace belnetor.Mde.Next.Validators {
    public class PaletteAktivValidator : IAsyncValidator<PalettenItem> {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, PalettenItem item) {
            return Task.FromResult(ValidateIntern(item));
        }

        private ValidationMessage ValidateIntern(PalettenItem palItem) {
            // The explicit comparison with false is the first gate. A pallet that passes it can
            // still fail on the deleted flag.
            if (palItem.AktivBool == false)
                return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorPaletteInaktiv, palItem.CollectionKey));
            if (palItem.IstGeloeschtBool)
                return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorPaletteGeloescht, palItem.CollectionKey));
            return new ValidationMessage(ValidationMessageType.None);
        }
    }
}
