/*
 * Prepares one document (MdeBeleg) for display. It works out a status from the document's Status
 * and IstVerarbeitet fields, and from that status an icon glyph and a resource color. It also
 * joins the recipient text and picks a message text. Only the constructor that takes navigation
 * and a document fills the positions and builds the commands. One command opens a memo page with
 * the message; the other clears the error on the server when online, then resets the local copy
 * and announces the computed properties again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Views;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.ViewModels
{
	/// <summary>
	/// Viewmodel der Beleginformationen
	/// </summary>
	[Preserve(AllMembers = true)]
	public class MdeBelegInfoVewModel : MdeBaseViewModel
	{

		/// <summary>
		/// Zugehöriger Beleg
		/// </summary>
		public MdeBeleg MdeBeleg { get; set; }

		/// <summary>
		/// command mdebelfehler anzeigen
		/// </summary>        
		public IAsyncCommand ShowMessageCommand { get; set; }

		/// <summary>
		/// command mdebelfehler entfernen
		/// </summary>
		public ICommand ClearMessageCommand { get; set; }

		/// <summary>
		/// empfänger anzeigen
		/// </summary>
		public string EmpfaengerShow
		{
			// Blank or null parts are dropped before joining, so Empfaenger "A" with an empty
			// Matchcode gives just "A", and both null give an empty string.
			get { return string.Join(AppResources.TrennzeichenPunkt, new List<string>() { MdeBeleg?.Empfaenger, MdeBeleg?.Matchcode }.Where(a => !string.IsNullOrWhiteSpace(a))); }
		}

		/// <summary>
		/// meldung anzeigen
		/// </summary>
		public string Message
		{
			// The error text wins over the warnings; the warnings are returned only when MdeFehler
			// is blank.
			get { return !string.IsNullOrWhiteSpace(MdeBeleg.MdeFehler) ? MdeBeleg.MdeFehler : MdeBeleg.MdeWarnungen; }
		}

		/// <summary>
		/// gibt es eine meldung?
		/// </summary>
		public bool ShowMessage
		{
			get { return !string.IsNullOrWhiteSpace(Message); }
		}

		/// <summary>
		/// gibt es eine fehlermeldung mit einem oder mehreren clear-icons?
		/// </summary>
		public bool ShowClearIcon
		{
			get { return BelegStatus == BelegStatus.Fehler; }
		}

		/// <summary>
		/// Status des Beleges
		/// </summary>
#pragma warning disable CA1721
		public BelegStatus BelegStatus
#pragma warning restore CA1721
		{
			get
			{
				// A null or zero Status, or IstVerarbeitet of -1, means no error state:
				// IstVerarbeitet 0 gives Neu and anything else gives Verarbeitet. For example,
				// Status 1 with IstVerarbeitet -1 yields Verarbeitet, Status 1 with 0 yields
				// Fehler, and Status 2 with 0 yields NotSet.
				if (MdeBeleg.Status == null || MdeBeleg.Status == 0 || MdeBeleg.IstVerarbeitet == -1)
				{
					if (MdeBeleg.IstVerarbeitet == 0)
						return BelegStatus.Neu;
					else
						return BelegStatus.Verarbeitet;
				}
				else
					if (MdeBeleg.Status == 1 && MdeBeleg.IstVerarbeitet == 0)
					return BelegStatus.Fehler;
				else
					return BelegStatus.NotSet;
			}
		}

		/// <summary>
		/// Icon Farbe je nach Status
		/// </summary>
		public Color StatusIconColor
		{
			get
			{
				if (MdeBeleg == null)
					return Color.White;
				else if (BelegStatus == BelegStatus.Fehler)
					return (Color)Application.Current.Resources["Error"];
				else if (BelegStatus == BelegStatus.Neu)
					return (Color)Application.Current.Resources["Interactive"];
				else if (BelegStatus == BelegStatus.Verarbeitet && !string.IsNullOrEmpty(MdeBeleg.MdeWarnungen))
					return (Color)Application.Current.Resources["Warning"];
				else if (BelegStatus == BelegStatus.Verarbeitet)
					return (Color)Application.Current.Resources["Success"];
				else
					return (Color)Application.Current.Resources["Interactive"];
			}
		}

		/// <summary>
		/// zugehöriges Icon ja nach Status
		/// </summary>
		public string StatusIcon
		{
			get
			{
				if (MdeBeleg == null)
					return null;
				else
				{
					// NotSet falls through to the last glyph.
					if (BelegStatus == BelegStatus.Fehler)
						return "\uE001";
					else if (BelegStatus == BelegStatus.Neu)
						return "\uEF53";
					else if (BelegStatus == BelegStatus.Verarbeitet)
						return "\uE86C";
					else
						return "\uE887";
				}
			}
		}

		public List<BelegPositionInfoViewModel> Positionen { get; set; } = new List<BelegPositionInfoViewModel>();

		/// <summary>
		/// standard konstruktor
		/// </summary>
		public MdeBelegInfoVewModel()
		{
		}
#pragma warning disable MVVMTK0045
		public MdeBelegInfoVewModel(INavigation nav, MdeBeleg mdeBeleg) : this()
		{
			Navigation = nav;
			MdeBeleg = mdeBeleg;

			// Positions are flattened and ordered by MdeBelPosID, then by MdeBelPosStID, and each
			// one may add several rows through FromMdeBelegPosition.
			foreach (var item in mdeBeleg.PositionenFlattern().OrderBy(a => a.MdeBelPosID).ThenBy(a => a.MdeBelPosStID))
			{
				Positionen.AddRange(BelegPositionInfoViewModel.FromMdeBelegPosition(item));
			}

			ShowMessageCommand = new AsyncCommand(async () => {

                try
                {
                    // Warnings are offered first and the error text is the fallback, which is the
                    // opposite order from Message.
                    var msg = MdeBeleg.MdeWarnungen;
                    if (string.IsNullOrWhiteSpace(msg))
                        msg = MdeBeleg.MdeFehler;
                    MemoPage pg = new MemoPage(SettingsService)
                    {
                        MdeBeleg = this.MdeBeleg,
                        Memo = msg,
                        Title1 = MdeBeleg.MdeBelegart,
                        Title2 = EmpfaengerShow
                    };


                    // Failures while building or pushing the page are reported through ShowError
                    // and do not escape the command.
                    await Navigation.PushAsync(pg);

                }
                catch (Exception e)
                {
                    ShowError(e.Message);
                }
            });

			ClearMessageCommand = new AsyncCommand(async () =>
			{
				try
				{
					var msg = MdeBeleg.MdeWarnungen;
					if (string.IsNullOrWhiteSpace(msg))
						msg = MdeBeleg.MdeFehler;
					// Nothing happens when there is no text or the device is offline, and no
					// message is shown in either case.
					if (!string.IsNullOrWhiteSpace(msg))
					{
						if (SettingsService.Online)
						{
							MdeBelegDataProvider mdeBelegDataProvider = new MdeBelegDataProvider(Navigation);
							await mdeBelegDataProvider.ClearError(MdeBeleg.SessionID, MdeBeleg.MachineID, MdeBeleg.MdeBelID);

							// The local state is reset only after ClearError returns; if it
							// throws, the catch reports it and the document keeps its error. With
							// Status 0, BelegStatus becomes Neu or Verarbeitet, depending on
							// IstVerarbeitet.
							MdeBeleg.Status = 0;
							MdeBeleg.MdeFehler = null;
							MdeBeleg.MdeWarnungen = null;

							// These properties are computed from MdeBeleg and have no backing
							// fields, so the view refreshes them only when told here.
							OnPropertyChanged(nameof(Message));
							OnPropertyChanged(nameof(ShowMessage));
							OnPropertyChanged(nameof(StatusIconColor));
							OnPropertyChanged(nameof(StatusIcon));
							OnPropertyChanged(nameof(ShowClearIcon));

							ShowSuccess(AppResources.ClearErrorErfolgreich);
						}                        
					}
				}
				catch (Exception e)
				{
					ShowError(e.Message);
				}
			});
		} //public MdeBelegInfoVewModel(
#pragma warning restore MVVMTK0045
	}
}
