/*
 * Holds the item view models of one list group under a key and caption, and can produce an
 * independent copy of itself.
 */
using System.Collections.Specialized;
using System.Linq;
using belnetor.Mde.Next.Resources;
using MvvmHelpers;

namespace belnetor.Mde.Next.ViewModels
{
    public class SeriennummernItemsGroup : ObservableRangeCollection<SeriennummerItemViewModel>
    {
        public string Key { get; }

        public string Caption { get; }

        /// <summary>
        /// Hides the header for blank captions and for the caption equal to the Erfasst resource
        /// text.
        /// </summary>
        public bool CaptionVisible => !string.IsNullOrWhiteSpace(Caption) && Caption != AppResources.Erfasst;

        public SeriennummernItemsGroup Clone()
        {
            var clone = new SeriennummernItemsGroup(Key, Caption);
            // Each item is cloned and all are added in one range call with a single Add
            // notification.
            clone.AddRange(this.Select(i => i.Clone()), NotifyCollectionChangedAction.Add);

            return clone;
        }

        public SeriennummernItemsGroup(string key, string caption)
        {
            Key = key;
            Caption = caption;
        }
    }
}
