/*
 * Selects the new template for a batch whose BatchRueckmeldung is new and the started template
 * otherwise; the item must be a PpsZeiterfassungBatchItemViewModel, because the result of the as
 * cast is dereferenced.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Tools
{
    public class BelegPpsZeitBatchDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate StartedTemplate { get; set; }
        public DataTemplate NewTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            var batch = item as PpsZeiterfassungBatchItemViewModel;

            return batch!.BatchRueckmeldung.IsNew ? NewTemplate : StartedTemplate;
        }
    }
}
