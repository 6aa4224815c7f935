using System;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Services;
using Microsoft.Extensions.DependencyInjection;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    /// <summary>Small state and notifications the capture view model's pieces use.</summary>
    public partial class PositionErfassungViewModel
    {
        /// <summary>Set while the document is being saved, so a second save does not start.</summary>
        private bool InSaveMDeBeleg;

        /// <summary>Short notice to the person (the page may show it); nothing when unset.</summary>
        public Action<string> Notification { get; set; }

        /// <summary>Tells the bindings that the current position changed.</summary>
        private void BelegPositionChangeNotification() => OnPropertyChanged(nameof(MdeBelegPosition));
    }

    public enum MessageBoxType { Ok, JaNein }

    /// <summary>Message boxes of the capture steps, shown through the app's DialogService.</summary>
    public static class MdeUserMessageBox
    {
        static IDialogService Dialogs => Startup.ServiceProvider.GetService<IDialogService>();

        /// <summary>Shows the message without waiting; true once it is shown.</summary>
        public static bool ShowMessage(string message, string caption, MessageBoxType type = MessageBoxType.Ok)
        {
            _ = Dialogs.ShowInfoAsync(string.IsNullOrWhiteSpace(caption) ? message : caption + "\n" + message);
            return true;
        }

        public static System.Threading.Tasks.Task<bool> AskForConfirmation(string message, string caption, string confirmCaption) =>
            Dialogs.ShowConfirmationDialogAsync(string.IsNullOrWhiteSpace(caption) ? message : caption + "\n" + message);
    }

    /// <summary>Feedback of the device: a wrong input gives the error sound.</summary>
    public static class Devices
    {
        public static class Vibrate
        {
            public static void InputNotOK() => DependencyService.Get<IMediaHelper>()?.PlaySystemSound();
        }
    }
}
