/*
 * Compares a date against the server clock fetched through a DbSyncService and reports an error
 * when they differ by more than 30 minutes in either direction; the builder argument is not used.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using System;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    public class DateTimeServerSyncValidator : IAsyncValidator<DateTime>
    {
        public async Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, DateTime date)
        {
            return await ValidateIntern(date);
        }

        private async Task<ValidationMessage> ValidateIntern(DateTime date)
        {
            var syncService = new DbSyncService(null);
            var serverTimestamp = await syncService.GetServerTimestamp();
            var serverdate = serverTimestamp.ToDateTime();

            // For example, date 10:00 against server 10:31 gives 31 minutes and an error, while
            // exactly 30 minutes still passes.
            if (Math.Abs((date - serverdate).TotalMinutes) > 30)
                return new(ValidationMessageType.Error, AppResources.TimeNotSync);

            return new(ValidationMessageType.Valid);
        }
    }
}
