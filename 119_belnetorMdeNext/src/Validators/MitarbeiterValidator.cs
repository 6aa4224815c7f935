/*
 * Passes an employee only if a record for it can be loaded by key through the settings service's
 * local connection, and returns the result as an already completed task.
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
	public class MitarbeiterValidator : IAsyncValidator<MitarbeiterItem> {
		public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MitarbeiterItem item) {
			return Task.FromResult(ValidateIntern(mdeBuilder, item));
		}

		private static ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, MitarbeiterItem item) {
			// The item itself supplies the key for the lookup. Only a null result fails, and the
			// fields of any record found are not inspected.
			var mitarbeiter = mdeBuilder._settingsService.LocalConnection.SelectByKey<MitarbeiterItem>(item);

			// This fails when the employee is missing locally. Otherwise validation passes.
			if (mitarbeiter == null)
				return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorMitarbeiterNotFound));

			return new ValidationMessage(ValidationMessageType.None);
		}
	}
}
