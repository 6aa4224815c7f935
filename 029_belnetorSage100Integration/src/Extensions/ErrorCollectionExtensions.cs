/*
 * Converts between belnetor.Shared.FromSage.ErrorCollection and ApplicationStateInfo in both
 * directions, item by item, and appends exceptions to an ApplicationStateInfo. An empty collection
 * converts to an empty one.
 */
using Renlarex.OfficeLine.Shared;
using Renlarex.Settings.OfficeLine.ConfigurationService;

namespace belnetor.Sage100.Integration.Extensions
{
    public static class ErrorCollectionExtensions
    {
        public static ApplicationStateInfo ToApplicationStateInfo(this belnetor.Shared.FromSage.ErrorCollection errors)
        {
            var result = new ApplicationStateInfo();
            foreach (var error in errors)
                result.Add(ToApplicationStateInfoItem(error));

            return result;
        }

        public static ApplicationStateInfoItem ToApplicationStateInfoItem(this belnetor.Shared.FromSage.ErrorItem error)
        {
            var severity = error.IsWarning ? ApplicationStateSeverity.Warning : ApplicationStateSeverity.Error;

            // Number, description, detail and source are copied one to one, so a round trip keeps
            // them unchanged.
            var result = new ApplicationStateInfoItem(severity)
            {
                Number = error.Number,
                Description = error.Desctioption,
                Detail = error.Datail,
                Source = error.Source,
            };

            return result;
        }

        public static belnetor.Shared.FromSage.ErrorCollection ToErrorCollection(this ApplicationStateInfo errors)
        {
            var result = new belnetor.Shared.FromSage.ErrorCollection();
            foreach (var error in errors)
                result.Add(ToErrorItem(error));

            return result;
        }

        public static belnetor.Shared.FromSage.ErrorItem ToErrorItem(this ApplicationStateInfoItem error)
        {
            var result = new belnetor.Shared.FromSage.ErrorItem
            {
                Number = error.Number,
                Desctioption = error.Description,
                IsWarning = error.Severity == ApplicationStateSeverity.Warning,
                Datail = error.Detail,
                Source = error.Source,
            };

            return result;
        }

        public static void AddException(this ApplicationStateInfo errors, System.Exception ex, bool warning = false)
        {
            var errorText = ex.Message;
            // In debug mode the stack trace is appended, giving for example "Message: x |
            // StackTrace: ..."; otherwise only the message is used.
            if (CommonSettings.IsDebugMode)
                errorText = "Message: " + errorText + " | StackTrace: " + ex.StackTrace;

            // Every exception is recorded under number 25020, either as an error or as a warning.
            if (!warning)
                errors.AppendError(25020, errorText);
            else
                errors.AppendWarning(25020, errorText);
        }


    }
}
