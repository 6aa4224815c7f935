/*
 * Chooses a row template for a production time entry: paused entries get the paused template,
 * otherwise an empty or null CurrentRunningDuration means not started and any other value means
 * started.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Tools
{
    public class BelegFaZeitDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate NotStartedTemlate { get; set; }
        public DataTemplate StartedTemplate { get; set; }
        public DataTemplate PausedTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            var fazeitItem = item as FaBelegZeitItem;

            if (fazeitItem!.IsPaused) return this.PausedTemplate;

            return string.IsNullOrEmpty(((FaBelegZeitItem)item).CurrentRunningDuration) ? NotStartedTemlate : StartedTemplate;
        }
    }
}
