/*
 * Builds grouped lists of document positions for a picker page: an "ist" group holding the builder
 * document's captured positions and a "soll" group holding the open target positions, plus a
 * separate copy of these groups that the page shows. FilterCommand rebuilds the shown copy from
 * the source groups after a 300 ms pause and drops a pending rebuild when the filter changes
 * again. Picking an item, submitting a filter that leaves one match, or adding a new position pops
 * the page and completes _taskCompletionSource with the chosen position or null. The _itemSelected
 * flag keeps that result from being set twice. Deleting removes the positions the builder reports
 * as affected from both the shown and source "ist" groups.
 */
using belnetor.Mde.Next.Resources;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using belnetor.Mde.Next.Views;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.ViewModels
{
    public class BelegPositionenViewModel : MdeBaseViewModel
    {
        BelegPositionViewModel _selectedObject;
        readonly MdeBelegBuilderBase _mdeBuilder;
        private string _filter;

        /// <summary>
        /// Read by doItemSelected and used as the fallback item in doDeleteItem. The setter raises
        /// no change notification.
        /// </summary>
        public BelegPositionViewModel SelectedObject
        {
            get { return _selectedObject; }

            set
            {
                _selectedObject = value;

            }
        }

        /// <summary>
        /// Source groups, filled once in the constructor. Filter runs read from them but never
        /// change them.
        /// </summary>
        public MvvmHelpers.ObservableRangeCollection<MdeBelegPositionsGroup> MdeBelegPositionsGroups { get; set; } = new MvvmHelpers.ObservableRangeCollection<MdeBelegPositionsGroup>();
        /// <summary>
        /// Groups the page displays, rebuilt on each filter run. Removals must be applied here as
        /// well as to the source groups.
        /// </summary>
        public MvvmHelpers.ObservableRangeCollection<MdeBelegPositionsGroup> MdeBelegPositionsGroupsShown { get; set; } = new MvvmHelpers.ObservableRangeCollection<MdeBelegPositionsGroup>();

        /// <summary>
        /// True while a pick or add is popping the page, so a second tap cannot set the completion
        /// source again.
        /// </summary>
        bool _itemSelected = false;

        public MdeBelegBuilderBase MdeBuilder => _mdeBuilder;

        public string Filter
        {
            get => _filter;
            set
            {
                _filter = value;
                OnPropertyChanged(nameof(Filter));
            }
        }

        public string FilterCaption { get; set; }

        /// <summary>
        /// Token source of the newest pending filter run. Each run swaps in a new one and cancels
        /// the one before it.
        /// </summary>
        private System.Threading.CancellationTokenSource throttleCts = new System.Threading.CancellationTokenSource();


        public BelegPositionenViewModel()
        { }

        public BelegPositionenViewModel(INavigation nav, MdeBelegBuilderBase mdeBuilder) : base(nav)
        {
            _mdeBuilder = mdeBuilder;
            FilterCaption = AppResources.CaptionFilter;

            DeletePositionCommand = new AsyncCommand<BelegPositionViewModel>(doDeleteItem);
            AddNewPositionCommand = new AsyncCommand(doAddNewItem);
            ItemSelectedCommand = new AsyncCommand(doItemSelected);

            // The caption counts only positions whose PosType is in PosTypesArtVeInv and whose
            // MdeBelPosStID is null or 0, but the group holds every position. For example, three
            // positions where one has MdeBelPosStID 5 give a count of 2 in a group of three.
            if (MdeBuilder.MdeBeleg.Positionen.Any())
            {
                var belegPositions = MdeBuilder.MdeBeleg.Positionen.Select(a => new BelegPositionViewModel(mdeBuilder.MdeBelegart, a, DeletePositionCommand));

                var belegPositionIst = new MdeBelegPositionsGroup("ist",
                    $"{AppResources.CaptionPositionenErfasst}: {belegPositions.Count(a => Constants.PosTypesArtVeInv.Contains(a.MdeBelegPosition.PosType) && a.MdeBelegPosition.MdeBelPosStID.GetValueOrDefault() == 0)}");
                belegPositionIst.AddRange(belegPositions);

                MdeBelegPositionsGroups.Add(belegPositionIst);
            }

            if (MdeBuilder.SollBeleg != null)
            {
                // Only target positions with RestMenge above zero are listed. Those that are
                // unlocked or locked by this document's Bearbeiter come first, in route order.
                // Those locked by anyone else are appended after them, in PosIndex order.
                List<BelegPositionViewModel> _array = MdeBuilder.SollBeleg.Positionen.Where(a => a.RestMenge > decimal.Zero && (a.SperrStatus == 0 || a.InBearbeitung == MdeBuilder.MdeBeleg.Bearbeiter))
                                                                                      .OrderBy(a => a.SollPositionRouteIndex)
                                                                                      .Select(a => new BelegPositionViewModel(mdeBuilder.MdeBelegart, a, DeletePositionCommand))
                                                                                      .ToList();
                _array.AddRange(MdeBuilder.SollBeleg.Positionen.Where(a => a.RestMenge > decimal.Zero && (a.SperrStatus != 0 && a.InBearbeitung != MdeBuilder.MdeBeleg.Bearbeiter))
                                                                                      .OrderBy(a => a.PosIndex)
                                                                                      .Select(a => new BelegPositionViewModel(mdeBuilder.MdeBelegart, a, DeletePositionCommand)));


				// The open count includes only entries that have an Artikelnummer, so entries
				// without one are shown but not counted.
				var belegPositionSoll = new MdeBelegPositionsGroup("soll",
                    $"{AppResources.CaptionPositionenOffen}: {_array.Count(a => !string.IsNullOrWhiteSpace(a.Artikelnummer))}");
                belegPositionSoll.AddRange(_array);

                MdeBelegPositionsGroups.Add(belegPositionSoll);
            }

            FilterCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // Installs a fresh source and cancels the previous one. An earlier run still
                    // in its delay then ends with TaskCanceledException, which the empty catch
                    // below swallows.
                    System.Threading.Interlocked.Exchange(ref throttleCts, new System.Threading.CancellationTokenSource()).Cancel();

                    // The continuation runs only if the delay finished uncancelled, and it runs on
                    // the captured synchronization context, so the bound collections change on the
                    // UI thread.
                    await Task.Delay(TimeSpan.FromMilliseconds(300), throttleCts.Token)
                              .ContinueWith(task =>
                              {
                                  List<MdeBelegPositionsGroup> reloadList = new List<MdeBelegPositionsGroup>();

                                  // Copies each group into a new one with the same key and
                                  // caption, so the source groups stay complete for later filters.
                                  for (int i = 0; i < MdeBelegPositionsGroups.Count; i++)
                                  {
                                      MdeBelegPositionsGroup group = MdeBelegPositionsGroups[i];

                                      MdeBelegPositionsGroup grouptoadd = new MdeBelegPositionsGroup(group.Key, group.Caption);

                                      // An empty or whitespace filter copies every item unchanged.
                                      if (string.IsNullOrWhiteSpace(Filter))
                                      {
                                          grouptoadd.AddRange(group, NotifyCollectionChangedAction.Add);
                                      }
                                      else
                                      {
                                          // Case-insensitive substring match on Artikelnummer,
                                          // ScanValue or Versandeinheit. Versandeinheit is also
                                          // tried with "00" in front, so the filter "00123"
                                          // matches Versandeinheit "123456" because "00123456"
                                          // contains it.
                                          grouptoadd.AddRange(group.Where(a => (!string.IsNullOrWhiteSpace(a.Artikelnummer) && a.Artikelnummer.ToLower().Contains(Filter.ToLower()))
                                                                            || (!string.IsNullOrWhiteSpace(a.ScanValue) && a.ScanValue.ToLower().Contains(Filter.ToLower()))
                                                                            || (!string.IsNullOrWhiteSpace(a.Versandeinheit) && (a.Versandeinheit.ToLower().Contains(Filter.ToLower())
                                                                            || string.Concat("00", a.Versandeinheit.ToLower()).Contains(Filter.ToLower())))), NotifyCollectionChangedAction.Add);
                                      }

                                      reloadList.Add(grouptoadd);
                                  }

                                  // The whole shown list is replaced rather than patched, so group
                                  // order always follows the source groups.
                                  MdeBelegPositionsGroupsShown.Clear();
                                  MdeBelegPositionsGroupsShown.AddRange(reloadList, NotifyCollectionChangedAction.Add);
                              }, CancellationToken.None, TaskContinuationOptions.OnlyOnRanToCompletion, TaskScheduler.FromCurrentSynchronizationContext());
                }
                catch (TaskCanceledException) { }
                catch (Exception ex1)
                {
                    ShowError(ex1.Message);
                }
            });


            // Starts the shown list as an unfiltered copy of the source groups.
            foreach (MdeBelegPositionsGroup mdeBelegPositionsGroup in MdeBelegPositionsGroups)
            {
                MdeBelegPositionsGroup grouptoadd = new MdeBelegPositionsGroup(mdeBelegPositionsGroup.Key, mdeBelegPositionsGroup.Caption);
                grouptoadd.AddRange(mdeBelegPositionsGroup);

                MdeBelegPositionsGroupsShown.Add(grouptoadd);
            }

            SubmitFilterCommand = new AsyncCommand(doFilter);
        }

        /// <summary>
        /// Returns false after showing an error when the item is null, its PosType is in
        /// PosTypesNoSelection, or it is locked by another user. A null item gets the same message
        /// as a type that cannot be selected.
        /// </summary>
        private bool ValidateItem(BelegPositionViewModel item)
        {
            if (item == null)
            {
                ShowError(AppResources.ErrorPositionNoSelectedPosType);
                return false;
            }

            if (Constants.PosTypesNoSelection.Contains(item.MdeBelegPosition.PosType))
            {
                ShowError(AppResources.ErrorPositionNoSelectedPosType);
                return false;
            }

            if (item.MdeBelegPosition.IsLockedByAnotherUser)
            {
                ShowError(string.Format(AppResources.ErrorPositionLockedByUser, item.MdeBelegPosition.InBearbeitung.Contains(@"\") ? item.MdeBelegPosition.InBearbeitung.Split('\\')[1] : item.MdeBelegPosition.InBearbeitung));
                return false;
            }

            return true;
        }


        public ICommand FilterCommand { get; set; }
        public ICommand SubmitFilterCommand { get; set; }

        public ICommand AddNewPositionCommand { get; set; }
        public ICommand DeletePositionCommand { get; set; }
        public IAsyncCommand ItemSelectedCommand { get; set; }

        /// <summary>
        /// Uses the passed item, falling back to SelectedObject. Matches the builder's returned
        /// positions by reference against each entry's MdeBelegPosition and removes the matches
        /// from the shown and source "ist" groups. If no "ist" group exists, First throws and the
        /// message is shown.
        /// </summary>
        async Task doDeleteItem(BelegPositionViewModel item)
        {
            try
            {
                var affected = await _mdeBuilder.DeletePosition((item ?? SelectedObject).MdeBelegPosition);

                List<BelegPositionViewModel> deleteditems = MdeBelegPositionsGroupsShown.First(a => a.Key == "ist").Where(a => affected.FirstOrDefault(p => ReferenceEquals(p, a.MdeBelegPosition)) != null).ToList();
                MdeBelegPositionsGroupsShown.First(a => a.Key == "ist").RemoveRange(deleteditems, NotifyCollectionChangedAction.Reset);
                List<BelegPositionViewModel> deletedsource = MdeBelegPositionsGroups.First(a => a.Key == "ist").Where(a => affected.FirstOrDefault(p => ReferenceEquals(p, a.MdeBelegPosition)) != null).ToList();
                MdeBelegPositionsGroups.First(a => a.Key == "ist").RemoveRange(deletedsource, NotifyCollectionChangedAction.Reset);
            }
            catch (Exception e)
            {
                ShowError(e.Message);
            }
        }

        /// <summary>
        /// Completes with null, meaning no existing position was picked. The flag stays set because
        /// the page is closing.
        /// </summary>
        async Task doAddNewItem()
        {
            // A tap while the page is already popping is ignored.
            if (_itemSelected) return;
            try
            {
                _itemSelected = true;
                await Navigation.PopAsync();
                _taskCompletionSource.SetResult(null);
            }
            catch (Exception e)
            {
                ShowError(e.Message);
            }
        }

        async Task doItemSelected()
        {
            // This guards against a second tap while the page is popping, which would
            // otherwise set the completion source twice. The finally block resets the flag
            // once this tap ends.
            if (_itemSelected) return;
            try
            {
                // With nothing selected, this returns before the flag is set.
                if (SelectedObject == null) return;

                _itemSelected = true;

                if (!ValidateItem(SelectedObject))
                {
                    _itemSelected = false;
                    return;
                }

                var item = SelectedObject.MdeBelegPosition;

                MdeBelegPositionsGroupsShown.Clear();

                await Navigation.PopAsync();
                // The result is set only after the pop has finished, so the caller resumes once
                // the page is gone.
                _taskCompletionSource.SetResult(item);
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
            finally
            {
                _itemSelected = false;
            }
        }

        /// <summary>
        /// Acts only when exactly one item is shown across all groups. That count reflects the last
        /// finished filter run, which can lag up to 300 ms behind Filter. For example, a filter
        /// that leaves a single "soll" entry with an Artikelnummer picks it directly.
        /// </summary>
        async Task doFilter()
        {
            try
            {
                if (MdeBelegPositionsGroupsShown.Sum(a => a.Count()) == 1)
                {
                    BelegPositionViewModel firstItem = MdeBelegPositionsGroupsShown.SelectMany(a => a).FirstOrDefault();

                    if (firstItem == null) return;

                    // An entry without an Artikelnummer is never picked directly.
                    if (string.IsNullOrWhiteSpace(firstItem.Artikelnummer)) return;

                    if (!ValidateItem(firstItem)) return;

                    // Checked after validation so an invalid item still shows its error. The flag
                    // is not reset here because the page is closing.
                    if (_itemSelected) return;
                    _itemSelected = true;
                    await Navigation.PopAsync();
                    _taskCompletionSource.SetResult(firstItem.MdeBelegPosition);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }
    }
}
