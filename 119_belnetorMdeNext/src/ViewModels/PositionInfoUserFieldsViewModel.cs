/*
 * Holds a position and a dictionary that maps user field names to their values. The dictionary is
 * filled after construction, and NoData stays true while it has no entries.
 */
using belnetor.Mde.Next.Data;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.ViewModels
{
    class PositionInfoUserFieldsViewModel : MdeBaseViewModel
    {
        public MdeBelegPosition MdeBelegPosition { get; }

        public bool NoData => !PosInfoUserFields.Any();

        /// <summary>
        /// Keys are unique, so adding a field name that is already present with Add throws, while
        /// setting it through the indexer replaces its value.
        /// </summary>
        public Dictionary<string, object> PosInfoUserFields = new Dictionary<string, object>();

        public PositionInfoUserFieldsViewModel()
        {
        }

        public PositionInfoUserFieldsViewModel(Xamarin.Forms.INavigation navigation, MdeBelegPosition mdeBelegPosition)
        {
            Navigation = navigation;
            MdeBelegPosition = mdeBelegPosition;
        }
    }
}
