using belnetor.Mde.Next.Controls;
using Xamarin.Forms;

// The named elements of the pages whose InitializeComponent is built in code (their *.Layout.xaml.cs
// piece): what the XAML generator declares for a page written in XAML.
namespace belnetor.Mde.Next.Views
{
    public partial class ErfassungColliPage
    {
        private IconedEntry BarcodeInput;
        private ListView list;
    }

    public partial class SeriennummerPage
    {
        private IconedEntry SeriennummerFilter;
        private ListView list;
    }

    public partial class PpsZeiterfassungBatchListPage
    {
        private IconedEntry FilterEntry;
        private Label changeMitarbeiter;
        private ListView ListPpsZeiterfassungBatch;
    }

    public partial class ArtikelMultiSelectPage
    {
        private IconedEntry FilterEntry;
        private ListView list;
    }

    public partial class PpsZeiterfassungBatchSelectFaPage
    {
        private IconedEntry FilterString;
    }
}

namespace belnetor.Mde.Next.Controls
{
    public partial class IconedEntry
    {
        private IconedEntry @this;
        private StackLayout controlStack;
        public Frame MainFrame;
        public Frame SubFrame;
        public Label iconLeft;
        public MdeEntry entryElement;
        public Label labelTitle;
        public Label iconRight;
        private Label validationMessage;
    }
}
