/*
 * Shows modal popups through the Rg.Plugins.Popup navigation: a yes/no confirmation, an info
 * message, and an error message with a system sound. Each method builds a popup, wires its buttons
 * to complete the popup's Reply, pushes it, awaits GetResult and then pops all popups, so callers
 * continue only after the user answers. The Exception overload shortens error text to the parts in
 * parentheses before showing it.
 */
using Rg.Plugins.Popup.Contracts;
using System;
using System.Net;
using System.Security.Authentication;
using System.ComponentModel.DataAnnotations;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.Resources;
using Xamarin.Forms;
using Xamarin.Essentials;
using belnetor.Mde.Next.Data.Services;

namespace belnetor.Mde.Next.Services
{
    public class DialogService : IDialogService
    {
        /// <summary>
        /// The popup stack is taken from the plugin's singleton, so every DialogService instance
        /// works on the same stack.
        /// </summary>
        private readonly IPopupNavigation _popupNavigation;

        public DialogService()
        {
            _popupNavigation = Rg.Plugins.Popup.Services.PopupNavigation.Instance;
        }

        /// <summary>
        /// The colours come from the application resources Success and Error; the dictionary lookup
        /// throws if either key is missing.
        /// </summary>
        public async Task<bool> ShowConfirmationDialogAsync(string message)
        {
            // Wahrscheinlich hätte es die Möglichkeit über eigene Contentpages zu gehen und dann View und Data zu binden auf Seiten "xaml"
            // aber die nachstehende Variante funktioniert auch. 

            var confirmPopUp = new ConfirmationPopUpPage(message)
            {
                YesCaption = AppResources.DialogYes,
                YesColor = (Color)Application.Current.Resources["Success"],
                YesBorderColor = (Color)Application.Current.Resources["Success"],
                YesTextColor = Color.White,
                YesIcon = "\uE86C",
                NoCaption = AppResources.DialogNo,
                NoColor = Color.White,
                NoBorderColor = (Color)Application.Current.Resources["Error"],
                NoTextColor = (Color)Application.Current.Resources["Error"],
                NoIcon = "\uE5C9",
            };
            return await ShowConfirmationDialogAsync(confirmPopUp);
        }

        /// <summary>
        /// Showing the popup.  Awaits till popup is canceled/accepted.
        /// </summary>
        /// <param name="confirmPopUp">Popup instance to show</param>
        /// <returns>TRUE if accepted.  FALSE if canceled</returns>
        public async Task<bool> ShowConfirmationDialogAsync(ConfirmationPopUpPage confirmPopUp)
        {
            // Each button settles Reply through TrySetResult, so only the first answer counts.
            confirmPopUp.YesCommand = new Command(() => confirmPopUp.Reply.TrySetResult(true));
            confirmPopUp.NoCommand = new Command(() => confirmPopUp.Reply.TrySetResult(false));
            await _popupNavigation.PushAsync(confirmPopUp);
            // Waits here until one of the commands has set the result.
            var result = (bool)await confirmPopUp.GetResult();

            // Removes all open popups, not only this one. Errors while closing are swallowed, so
            // the answer is still returned.
            try
            {
                await _popupNavigation.PopAllAsync();
            }
            catch (Exception)
            {
            }

            return result;
        }

        public async Task ShowInfoAsync(string message)
        {
            var infoPopUp = new InfoPopUpPage(message)
            {
                YesCaption = AppResources.DialogOK,
                YesColor = (Color)Application.Current.Resources["Interactive"],
                YesBorderColor = (Color)Application.Current.Resources["Interactive"],
                YesTextColor = Color.White,
                YesIcon = "\uE86C",
            };
            // Only a Yes button is wired, and the awaited result itself is not used.
            infoPopUp.YesCommand = new Command(p => infoPopUp.Reply.TrySetResult(true));
            await _popupNavigation.PushAsync(infoPopUp);
            await infoPopUp.GetResult();
            try
            {
                await _popupNavigation.PopAllAsync();
            }
            catch (Exception)
            {
            }

        }

        public async Task ShowErrorAsync(string message)
        {
            var errorPopUp = new InfoPopUpPage(message)
            {
                YesCaption = AppResources.DialogOK,
                YesColor = (Color)Application.Current.Resources["Error"],
                YesBorderColor = (Color)Application.Current.Resources["Error"],
                YesTextColor = Color.White,
                YesIcon = "\uE86C"
            };
            errorPopUp.YesCommand = new Command(() => errorPopUp.Reply.TrySetResult(true));
            // A sound plays before the popup appears; the helper comes from the platform
            // DependencyService.
            var mediaHelper = DependencyService.Get<IMediaHelper>();
            mediaHelper.PlaySystemSound();
            await _popupNavigation.PushAsync(errorPopUp);
            await errorPopUp.GetResult();
            try
            {
                await _popupNavigation.PopAllAsync();
            }
            catch (Exception)
            {
            }

        }

        /// <summary>
        /// Only messages that contain both parentheses and come from exceptions mapped to
        /// InternalServerError (every type not listed in GetErrorCode) are shortened. Example: a
        /// generic exception 'Save failed (Lot blocked) (Qty 0)' is shown as 'Lot blocked, Qty 0',
        /// while an AuthenticationException keeps its full text.
        /// </summary>
        public async Task ShowErrorAsync(Exception e)
        {
            var message = e.Message;
            var hsc = GetErrorCode(e);
            if (hsc == HttpStatusCode.InternalServerError && message.Contains("(") && message.Contains(")"))
            {
                message = ExtractSubMessage(message);
            }
            await ShowErrorAsync(message);
        }

        /// <summary>
        /// Maps exception types to HTTP status codes. Only the InternalServerError default changes
        /// what ShowErrorAsync shows.
        /// </summary>
        private System.Net.HttpStatusCode GetErrorCode(Exception e)
        {
            switch (e)
            {
                case AuthenticationException _:
                    return HttpStatusCode.Forbidden;
                case ValidationException _:
                    return HttpStatusCode.BadRequest;
                case NotImplementedException _:
                    return HttpStatusCode.NotImplemented;
                default:
                    return HttpStatusCode.InternalServerError;
            };

        }

        /// <summary>
        /// Lazily matches each shortest '(...)' span, strips the parentheses and joins the contents
        /// with commas. Text outside the parentheses is dropped, and when nothing matches the
        /// result is an empty string.
        /// </summary>
        private string ExtractSubMessage(string str)
        {
            var regEx = new Regex(@"\(.*?\)");
            var result = regEx.Matches(str);
            var sb = new StringBuilder();
            for (int i = 0; i < result.Count; i++)
            {
                if (sb.Length > 0) sb.Append(", ");
                sb.Append(result[i].Value.Replace("(", string.Empty).Replace(")", string.Empty));
            }
            return sb.ToString();
        }
    }
}
