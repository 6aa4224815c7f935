/*
 * Wraps one list entry (MdeBelegListItem) for a document list. Five display fields pass Feld1 to
 * Feld5 through from the entry, and the status icon, its color and the visibility of the message
 * icon are computed from the entry's BelegStatus and Meldung. The single command reacts to the
 * status: for an error it opens a memo page that can clear the error in the database and waits
 * until that page closes, and for new or processed entries it shows an info text.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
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
	/// Viewmodel des Istbeleg-Listeneintrages
	/// </summary>
	[Preserve(AllMembers = true)]
	public class MdeIstBelegListItemViewModel : MdeBaseViewModel
	{

		#region Properties

		/// <summary>
		/// Items
		/// </summary>
		private MdeBelegListItem _beleg;
		public MdeBelegListItem BelegItem
		{
			get { return _beleg; }
			set
			{
				_beleg = value;
				OnPropertyChanged(nameof(BelegItem));
			}
		}

		/// <summary>
		/// command mdebelfehler anzeigen
		/// </summary>        
		public IAsyncCommand ShowMessageCommand { get; set; }


		public string Field1
		{
			get { return BelegItem?.Feld1; }
			// The assigned value is discarded; the setter only raises a change notification so
			// that bindings read Feld1 from the entry again.
			set { OnPropertyChanged(nameof(Field1)); }
		}

		public string Field2
		{
			get { return BelegItem?.Feld2; }
			set { OnPropertyChanged(nameof(Field2)); }
		}

		public string Field3
		{
			get { return BelegItem?.Feld3; }
			set { OnPropertyChanged(nameof(Field3)); }
		}

		public string Field4
		{
			get { return BelegItem?.Feld4; }
			set { OnPropertyChanged(nameof(Field4)); }
		}

		public string Field5
		{
			get { return BelegItem?.Feld5; }
			set { OnPropertyChanged(nameof(Field5)); }
		}
		/// <summary>
		/// Icon Farbe je nach Status
		/// </summary>
		public Color StatusIconColor
		{
			get
			{
				if (BelegItem == null)
					return Color.White;
				else if (BelegItem.BelegStatus == BelegStatus.Fehler)
					return (Color)Application.Current.Resources["Error"];
				else if (BelegItem.BelegStatus == BelegStatus.Neu)
					return (Color)Application.Current.Resources["Interactive"];
				else if (BelegItem.BelegStatus == BelegStatus.Verarbeitet && !string.IsNullOrEmpty(BelegItem.Meldung))
					return (Color)Application.Current.Resources["Warning"];
				else if (BelegItem.BelegStatus == BelegStatus.Verarbeitet)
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
				if (BelegItem == null)
					return null;
				else
				{
					if (BelegItem.BelegStatus == BelegStatus.Fehler)
						return "\uE001";
					else if (BelegItem.BelegStatus == BelegStatus.Neu)
						return "\uEF53";
					else if (BelegItem.BelegStatus == BelegStatus.Verarbeitet)
						return "\uE86C";
					else
						return "\uE887";
				}
			}
		}

		/// <summary>
		/// gibt es eine meldung?
		/// </summary>
		public bool MessageIconVisible
		{
			get
			{
				// A Meldung made only of whitespace counts as no message.
				return !string.IsNullOrWhiteSpace(BelegItem.Meldung);
			}
		}
		#endregion Properties

		/// <summary>
		/// Übergabe des MDEBeleglistitem
		/// </summary>
		/// <param name="item"></param>
		public MdeIstBelegListItemViewModel(INavigation navigation, MdeBelegListItem item)
		{
			Navigation = navigation;
			BelegItem = item;

			ShowMessageCommand = new AsyncCommand(() => {
				try
				{
					var msg = "";
					// NotSet and any other status fall to default and do nothing.
					switch (BelegItem.BelegStatus)
					{
						case BelegStatus.Fehler:
							// This msg is not passed on; ShowMemo applies the same fallback
							// when Meldung is blank.
							msg = string.IsNullOrWhiteSpace(BelegItem?.Meldung)
								? Resources.AppResources.MessageBelegStatusError
								: BelegItem?.Meldung;
							// The Task<string> from ShowMemo is returned as the command's task, so
							// the command completes only after the memo page closes. Because
							// ShowMemo is async, its exceptions travel with that task and do not
							// reach the catch below.
							return ShowMemo();
                        case BelegStatus.Neu:
							msg = Resources.AppResources.MessageBelegStatusVerarbeitetNein;
							this.ShowInfo(msg);
							break;
						case BelegStatus.Verarbeitet:
							// Without a Meldung, the generic processed text is shown.
							msg = string.IsNullOrWhiteSpace(BelegItem?.Meldung) ? Resources.AppResources.MessageBelegStatusVerarbeitet : BelegItem?.Meldung;
                            ShowInfo(msg);
                            break;
						default:
							break;
					}
				}
				catch (Exception e)
				{
					ShowError(e.Message);
				}

                // Reached for Neu, for Verarbeitet, for the default case and after a caught
                // exception.
                return Task.CompletedTask;
            });
		}

			private async Task<string> ShowMemo()
			{
                if (BelegItem == null)
                    return null;

                // A minimal document that carries only the keys SessionID, MachineID and MdeBelID;
                // every other field keeps its default.
                MdeBeleg beleg = new MdeBeleg
                {
                    SessionID = BelegItem.SessionID,
                    MachineID = BelegItem.MachineID,
                    MdeBelID = BelegItem.MdeBelID
                };

                // Feld2 is always the first part, even when blank, and Feld4 is added only when it
                // has text, so Feld2 "X" with Feld4 "Y" gives X, the separator, then Y.
                List<string> list = new List<string>() { BelegItem.Feld2 };

                if (!string.IsNullOrWhiteSpace(BelegItem.Feld4))
                    list.Add(BelegItem.Feld4);

                MemoPage pg = new MemoPage(SettingsService)
                {
                    MdeBeleg = beleg,
                    ClearMemoMode = Constants.ClearMemoMode.ClearDatabase,
                    Memo = string.IsNullOrWhiteSpace(BelegItem.Meldung) ? AppResources.MessageBelegStatusError : BelegItem.Meldung,
                    Title1 = BelegItem.Feld1,
                    Title2 = string.Join(AppResources.TrennzeichenPunkt, list)
                };

                // The method resumes only when the page's ClosedTask completes, then returns its
                // string; it returns null without navigating when there is no entry.
                await Navigation.PushAsync(pg);
                return await pg.ClosedTask;
            }
        }
	}
