/*
 * Collects validators under string keys and runs them against one document builder. BuildValidator
 * creates an instance bound to a builder and navigation, and chained AddValidator calls register
 * validators, with the key defaulting to the full name of the validated type. Validate runs a
 * key's validators in order and stops at the first one that does not end in true, showing feedback
 * through ProcessToastStatus. ValidateSilent runs all of them without any UI and returns the
 * messages that are not Valid.
 */
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using Microsoft.Extensions.DependencyInjection;
using System.Collections;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Validators
{
    public class ValidationProcessor
    {
        /// <summary>
        /// Each value is the List&lt;IAsyncValidator&lt;T&gt;&gt; created by the first AddValidator
        /// call for its key, so a key must be used with a single T. Adding a validator of another T
        /// through IList.Add throws ArgumentException, and calling Validate with another T fails
        /// its cast.
        /// </summary>
        private readonly Dictionary<string, IList> _validators = new();

        /// <summary>
        /// Each instance keeps the builder and navigation passed to the BuildValidator call that
        /// created it.
        /// </summary>
        private MdeBelegBuilderBase _mdebelegBuilder;
        private INavigation _navigation;
        /// <summary>
        /// Resolved from the application service provider once, when the instance is created.
        /// </summary>
        public IDialogService DialogService { get; } = Startup.ServiceProvider.GetService<IDialogService>();

        /// <summary>
        /// The parameterless constructor leaves builder and navigation null, so validators on an
        /// instance created directly receive a null builder.
        /// </summary>
        public static ValidationProcessor BuildValidator(MdeBelegBuilderBase mdeBelegBuilder, INavigation navigation)
        {
            var processor = new ValidationProcessor();
            processor._mdebelegBuilder = mdeBelegBuilder;
            processor._navigation = navigation;
            return processor;
        }

        public ValidationProcessor AddValidator<T>(IAsyncValidator<T> validator)
        {
            var key = typeof(T).FullName; // Wichtig wenn Dictionary Key an betroffenes Feld angelich wird
            return this.AddValidator(key, validator);
        }

        public ValidationProcessor AddValidator<T>(string key, IAsyncValidator<T> validator)
        {
            if (!_validators.ContainsKey(key))
                _validators.Add(key, new List<IAsyncValidator<T>>());        

            _validators[key].Add(validator);
            return this;
        }

        /// <summary>
        /// Only the key derived from T is checked and the validator argument is not compared, so
        /// this returns true once any validator for T is registered.
        /// </summary>
        public bool ValidatorExists<T>(IAsyncValidator<T> validator)
        {
            var key = typeof(T).FullName; // Wichtig wenn Dictionary Key an betroffenes Feld angelich wird
            return _validators.ContainsKey(key);
        }

        /// <summary>
        /// Drops the whole list for the key, that is every validator registered for T, not only the
        /// one passed.
        /// </summary>
        public void RemoveValidator<T>(IAsyncValidator<T> validator)
        {
            var key = typeof(T).FullName; // Wichtig wenn Dictionary Key an betroffenes Feld angelich wird
            if (_validators.ContainsKey(key))
                _validators.Remove(key);
        }
        /// <summary>
        /// The entire list under the key is dropped and the validator argument is not used.
        /// </summary>
        public void RemoveValidator<T>(string key, IAsyncValidator<T> validator)
        {
            if (!_validators.ContainsKey(key)) return;
            _validators.Remove(key);
        }

        public async Task<bool> Validate<T>(T item)
        {
            var key = typeof(T).FullName; // Wichtig wenn Dictionary Key an betroffenes Feld angelich wird
            return await this.Validate(key, item);
        }

        public async Task<bool> Validate<T>(string key, T item)
        {
            // A key with no validators counts as passed.
            if (!_validators.ContainsKey(key))
                return true;

            foreach (IAsyncValidator<T> validator in _validators[key])
            {
                // Validators run one after another, each awaited before the next. The first false
                // result, from an error or a declined confirmation, skips the rest.
                var result = await ProcessToastStatus(validator.ValidateAsync(_mdebelegBuilder, item));

                if (!result)
                    return false;
            }

            return true;
        }

        public async Task<IEnumerable<ValidationMessage>> ValidateSilent<T>(T item)
        {
            var key = typeof(T).FullName; // Wichtig wenn Dictionary Key an betroffenes Feld angelich wird
            return await this.ValidateSilent(key, item);
        }

        public async Task<IEnumerable<ValidationMessage>> ValidateSilent<T>(string key, T item)
        {
            List<ValidationMessage> result = new();
            if (!_validators.ContainsKey(key))
                return result;

            // Every validator runs here, even after a failure, so the result can hold several
            // messages in registration order.
            foreach (IAsyncValidator<T> validator in _validators[key])
            {
                ValidationMessage msg = await validator.ValidateAsync(_mdebelegBuilder, item);

                if (msg.Type == ValidationMessageType.Valid)
                    continue;
                else
                    result.Add(msg);
            }

            return result;
        }

        /// <summary>
        /// Confirm returns the user's answer and Error shows an error dialog and returns false.
        /// Info, Valid and any other type return true.
        /// </summary>
        public async Task<bool> ProcessMessage(Task<ValidationMessage> message)
        {
            var msg = await message;
            switch (msg.Type)
            {
                case ValidationMessageType.Valid:
                    return true;
                case ValidationMessageType.Confirm:
                    return await this.DialogService.ShowConfirmationDialogAsync(msg.Message);

                case ValidationMessageType.Error:
                    await this.DialogService.ShowErrorAsync(msg.Message);
                    return false;

                case ValidationMessageType.Info:
                    await this.DialogService.ShowInfoAsync(msg.Message);
                    return true;
            }

            return true;
        }

        /// <summary>
        /// Errors with details are shown as an awaited snackbar. Errors without details and info
        /// messages go through ShowError and ShowInfo on a new MdeBaseViewModel bound to the stored
        /// navigation. Confirmations still use a dialog.
        /// </summary>
        public async Task<bool> ProcessToastStatus(Task<ValidationMessage> message)
        {
            var msg = await message;
            switch (msg.Type)
            {
                case ValidationMessageType.Valid:
                    return true;
                case ValidationMessageType.Confirm:
                    return await this.DialogService.ShowConfirmationDialogAsync(msg.Message);
                case ValidationMessageType.Error:
                    if (!string.IsNullOrWhiteSpace(msg.MessageDetails))
                    {
                        await new MdeBaseViewModel(_navigation).ShowErrorSnackbarAsync(msg.Message, msg.MessageDetails);
                    }
                    else
                    {
                        new MdeBaseViewModel(_navigation).ShowError(msg.Message);
                    }
                    return false;

                case ValidationMessageType.Info:
                    new MdeBaseViewModel(_navigation).ShowInfo(msg.Message);
                    return true;
            }

            return true;
        }
    }

    public class ValidatorException : System.Exception
    {
        public ValidatorException(string message) : base(message)
        {
        }
    }
}
