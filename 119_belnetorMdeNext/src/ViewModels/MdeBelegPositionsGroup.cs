/*
 * Groups position rows under a Key and a Caption; the base collection lets rows be added in bulk
 * with change notifications.
 */
using belnetor.Mde.Next.Data;
using MvvmHelpers;
using System.Windows.Input;

namespace belnetor.Mde.Next.ViewModels
{
    public class MdeBelegPositionsGroup : ObservableRangeCollection<BelegPositionViewModel>
    {
        public string Key { get; }
        public string Caption { get; }

        public MdeBelegPositionsGroup(string key, string caption)
        {
            this.Key = key;
            this.Caption = caption;
        }
    }
}
