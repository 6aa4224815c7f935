/*
 * Declares the contracts that shared code uses for dialogs, app updates and picture or sound
 * helpers. It also declares the enums for update platforms, scale commands and message kinds, and
 * the names of document type events. Only signatures and enum members are declared; the behaviour
 * belongs to the implementing classes.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Views;

namespace belnetor.Mde.Next.Services
{
    /// <summary>Popups for questions, information and errors (DialogService).</summary>
    public interface IDialogService
    {
        Task<bool> ShowConfirmationDialogAsync(string message);
        /// <summary>
        /// This overload takes a prepared ConfirmationPopUpPage instead of plain text and returns
        /// the same bool answer.
        /// </summary>
        Task<bool> ShowConfirmationDialogAsync(ConfirmationPopUpPage confirmPopUp);
        Task ShowInfoAsync(string message);
        Task ShowErrorAsync(string message);
        /// <summary>
        /// This overload takes the whole exception. AbfVorgangDataProvider instead shows only
        /// ex.Message through ShowInfoAsync.
        /// </summary>
        Task ShowErrorAsync(Exception e);
    }

    /// <summary>The platform's installer: what the device head brings (Windows: UpdateService).</summary>
    public interface IUpdateService
    {
        /// <summary>
        /// Takes a URL, whereas Update takes a local path.
        /// </summary>
        Task DownloadNewVersion(string appFileUrl);
        Task Update(string path);
        string GetCurrentlyInstalledVersion();
    }

    public interface IAppUpdateManager
    {
        /// <summary>
        /// Returns no result, so whatever the check finds is handled inside the implementation.
        /// </summary>
        Task CheckForUpdatesAsync();
    }

    /// <summary>Plattform der App-Updatedatei (Route /api/Update/.../{platform}).</summary>
    public enum Platform
    {
        /// <summary>
        /// With default numbering, Android is 0 and Windows is 1.
        /// </summary>
        Android,
        Windows
    }

    public enum WaageCommand
    {
        /// <summary>
        /// Unknown is the first member, so default(WaageCommand) is Unknown.
        /// </summary>
        Unknown,
        InitWaage,
        Wiegen,
        Zuwiegen,
        Zaehlen,
        ReferenzAnzahl,
        Tara,
        Tarieren,
        OpenWaageStatus
    }

    public enum WaageMessageType
    {
        Message,
        Error,
        /// <summary>
        /// Unknown is the last member here, so default(WaageMessageType) is Message, not Unknown.
        /// </summary>
        Unknown
    }

    /// <summary>Server-side events of a document type, sent by name (BelegartenEventsService).</summary>
    public enum BelegartenSubmitEvents
    {
        /// <summary>
        /// These events are sent by name, so renaming a member changes what the server receives.
        /// </summary>
        SubmitUserLogin, SubmitSollBeleg, SubmitKto, SubmitVorgang, SubmitFertigungsauftrag, SubmitArbeitsgang, SubmitLagerplatz, SubmitExtraLagerplatz,
        SubmitArtikel, SubmitArtikelnummer, SubmitMenge, SubmitCharge, SubmitChargeMenge, SubmitChargenMenge, SubmitSeriennummer,
        SubmitColli, SubmitAnalysemerkmal, SubmitUserField, SubmitUserFields, SubmitVeAuswahlFilter, SubmitOnlineKommissionierung,
        SubmitOnlineProduktionArtikel, SubmitZeitErfassungStart, SubmitZeitErfassungRuesten, SubmitZeitErfassungEnde, SubmitSave,
        OnSaveBelegMengeExpectedNotZero, OnSaveLieferscheinVirtuell, OnSubmitEanEinlagerungKomponenten, OnSubmitEanEinlagerungVe,
        OnSubmitEanKommissionierungKomponenten, OnSubmitEanKommissionierungVe
    }

    /// <summary>
    /// UserInputArtikel and AfterSollPositionVorschlag are the events raised during the article
    /// input step of the position capture.
    /// </summary>
    public enum BelegartenUserInputEvents
    {
        UserInputSollBeleg, UserInputKto, UserInputFertigungsauftrag, UserInputArbeitsgang, UserInputLagerplatz, UserInputExtraLagerplatz,
        UserInputArtikel, UserInputMenge, UserInputCharge, UserInputChargeFilter, UserInputChargeMenge, UserInputSeriennummer,
        UserInputColli, UserInputAnalysemerkmal, UserInputUserfield, UserInputVeAuswahlFilter, UserInputOnlineProduktionArtikel,
        AfterSollPositionVorschlag, BeforeOpenChargeNewForm, BeforeOpenLagerplatzSelectForm, BeforeOpenSeriennummernNewForm,
        RefreshMdePositionBezeichnung, OnUserInputEanEinlagerungKomponenten, OnUserInputEanEinlagerungVe,
        OnUserInputEanKommissionierungKomponenten, OnUserInputEanKommissionierungVe
    }

    public enum BelegartenInitFieldEvents
    {
        InitUserfield, OnInitFieldEanEinlagerungKomponenten, OnInitFieldEanKommissionierungKomponenten
    }
}

namespace belnetor.Mde.Next.Data.Services
{
    /// <summary>Picture and sound helpers of the device head (UWP: MediaHelper).</summary>
    public interface IMediaHelper
    {
        Task<Tuple<int, int>> GetOriginalDimensionsAsync(string fileFullPath);
        void PlaySystemSound();
        byte[] ReadFully(System.IO.Stream input);
        /// <summary>
        /// Works on raw bytes, so a stream can first be turned into bytes with ReadFully.
        /// </summary>
        Task<byte[]> ResizeImage(byte[] imageData, double width, double height);
    }
}
