using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using MvvmHelpers;
using MvvmHelpers.Commands;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using belnetor.Mde.Next.Behaviors;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using Rg.Plugins.Popup.Extensions;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        private enum UserInputCommandType
        {
            ArtikelZuLagerplatzInput
        }

        /// <summary>
        /// Suggests the next position to capture. A queued article-to-storage-place input takes
        /// precedence: it is applied to the current position and the method returns without asking
        /// the builder for a new suggestion.
        /// </summary>
        public async Task SuggestNextPosition(SuggestPositionBehavior suggestPositionBehavior, bool forcePositionInit = false)
        {
            //Zuerst Queue abarbeiten, da in ProcessUserInputEvent evtl. die speicherung der Position auf Rohdatenebene aufgerufen wird.
            await RelieseSollPosition();
            if (UserInputCommandQueue.Count > 0)
            {
                //Position speichern, falls noch nicht passiert
                await SetPosition(null, true);
                // the queued input goes into a new position of the builder
                MdeBelegPosition = await MdeBuilder.SuggestNextPosition(new SuggestPositionBehavior { NewPositionNeeded = true });
                //Queue abarbeiten
                var userInputCommandQueueItem = UserInputCommandQueue.Dequeue();

                #region Users abfragen

                // Only one queued item is taken per call, so further queued inputs wait for later
                // calls.
                if (userInputCommandQueueItem.UserInputCommandType == UserInputCommandType.ArtikelZuLagerplatzInput)
                {
                    var artikelItemVariantenItem = userInputCommandQueueItem.Artikel;

                    // If neither the article nor its variant is set, the dequeued item is dropped
                    // and the normal suggestion below runs instead.
                    if (artikelItemVariantenItem.Item1 != null || artikelItemVariantenItem.Item2 != null)
                    {
                        inSubmit = false;
                        // The storage place is set before SetArtikel because SetArtikel receives
                        // MdeBelegPosition.Lagerplatz as its argument.
                        MdeBelegPosition.SetLagerplatz(userInputCommandQueueItem.Lagerplatz);
                        await Validate(artikelItemVariantenItem.Item1, artikelItemVariantenItem.Item2, MdeBelegPosition.Lagerplatz);
                        return;
                    }
                }

                #endregion Users abfragen
            }

            MdeBelegPosition = await MdeBuilder.SuggestNextPosition(suggestPositionBehavior);

            // Validation runs only when the behavior does not ask for a new position.
            if (suggestPositionBehavior.NewPositionNeeded == false)
                ValidateSuggestNextPosition();

            // The builder may return no position. Everything below dereferences MdeBelegPosition,
            // so the method stops here.
            if (MdeBelegPosition == null)
                return;

            MdeBelegartenEventRequest response =
                await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.AfterSollPositionVorschlag, null, MdeBelegPosition);
            RefreshBezeichnungByRequest(response);

            // Old entry values are cleared so they do not carry over onto the newly suggested
            // position.
            Menge = null;
            Kurzbezeichnung = null;

            if (MdeBuilder.MdeBelegart.GetProperty<short>(10047) == 1
                || forcePositionInit)
            {
                // The shipping unit comes from the pallet position when one exists. Otherwise it
                // falls back to "Artikelnummer:AuspraegungID", for example "4711:3".
                VENummer = MdeBelegPosition.PalettenPosItem?.Versandeinheit.ToString();
                //Viele Veranstaltungen funktionieren ohne VENummer. Dort kann man eine leere VE anlegen in der man dann Ware reinscannt, aber wir haben bestimmte Lieferanten/Veranstaltungen, die aufgrund ihrer Software meinen immer VE-Nummern pflegen zu müssen.
                if (string.IsNullOrWhiteSpace(VENummer)
                    && !string.IsNullOrWhiteSpace(MdeBelegPosition.Artikelnummer))
                    VENummer =
                        $"{MdeBelegPosition.Artikelnummer}:{MdeBelegPosition.AuspraegungID}";

                // The article input is processed only when a shipping unit number was found,
                // either from the pallet position or from the fallback.
                if (!string.IsNullOrWhiteSpace(VENummer))
                    await HandleArtikelInput();
            }
            else
            {
                VENummer = null;
                Menge = null;
            }

            if (MdeBuilder.MdeBelegart.VorschlagLagerplatzBool)
                Kurzbezeichnung = MdeBelegPosition.Lagerplatz?.Kurzbezeichnung;

            // The storage place short name is also shown when setting 10019 is positive and the
            // document contains at least one reference withdrawal position, even when
            // VorschlagLagerplatzBool is off.
#if OTHER_VERSION // no reference-withdrawal position type in this version's MdePositionsType
            if (MdeBuilder.MdeBelegart.GetProperty<short>(10019) > 0
                && MdeBelegPosition.Lagerplatz != null
                && MdeBelegPosition.Parent.Positionen
                    .Where(p => p.PosType == MdePositionsType.PositionsReferenzEntnahme).Count() > 0)
                Kurzbezeichnung = MdeBelegPosition.Lagerplatz?.Kurzbezeichnung;
#endif

            if (MdeBelegPosition != null)
                await ShowPositionInfo(true);

            await MdeBuilder.RefreshMdeGeraeteUsageDetails(MdeBuilder.MdeBelegart.Kennzeichen);

            OnPropertyChanged(nameof(MengeBezeichnung));
            OnPropertyChanged(nameof(MdeBelegPosition));
            OnPropertyChanged(nameof(PositionsCreated));
            OnPropertyChanged(nameof(PositionsCreatedVisible));
            OnPropertyChanged(nameof(AuspraegungTextShown));
            OnPropertyChanged(nameof(AuspraegungTextShownVisible));
            OnPropertyChanged(nameof(Bezeichnung2Visible));
            OnPropertyChanged(nameof(MengeInfoTextShown));
            OnPropertyChanged(nameof(MengeInfoTextShownVisible));
            OnPropertyChanged(nameof(RestMenge));
            OnPropertyChanged(nameof(RestMengeBadgeColor));
            OnPropertyChanged(nameof(RestMengeVisible));
            OnPropertyChanged(nameof(Progress));
            OnPropertyChanged(nameof(LagerkennungReadonly));

            // The shipping unit field is made editable again for each newly suggested position.
            VeNummerReadonly = false;

            OnPropertyChanged(nameof(MengeBezeichnung));
            OnPropertyChanged(nameof(SubmitColor));
            OnPropertyChanged(nameof(ShowFinishedLabelPosition));
            OnPropertyChanged(nameof(ShowFinishedLabelOnlineKomm));
            OnPropertyChanged(nameof(ShowFinishedLabelSaveBeleg));
            OnPropertyChanged(nameof(ShowMaxPositionsReached));
            OnPropertyChanged(nameof(ShowOnlineProdStart));
            SetFocus(null);
        }
    }
}
