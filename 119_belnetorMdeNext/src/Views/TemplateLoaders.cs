/*
 * Provides the row and header factories for several list pages. Each private Load method and each
 * nested loader's LoadDataTemplate builds its result by handing off to another factory, to a
 * CreateContent call on a template, or to a freshly created loader, and several row kinds share
 * one factory. Loaders that need the page get it through root, which is set together with
 * parentValues in an object initializer before LoadDataTemplate is called. The last part routes
 * the detail page's stock-loading calls to the tasks that subtract reservations.
 */
using System.Threading.Tasks;
using Xamarin.Forms;

// The cell factories that the code-built InitializeComponent pieces (<Page>.Layout.xaml.cs) name, joined
// to the cell bodies that stand in the other pieces of the same page under other names; and the
// fields parentValues/root that the XAML generator gives each template loader.
namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage
    {
        private sealed partial class OnlineProduktionTemplateLoader { internal object[] parentValues; internal BelegPositionenPage root; }
        private sealed partial class VerbundEndeTemplateLoader { internal object[] parentValues; internal BelegPositionenPage root; }

        /// <summary>
        /// Every call builds a new loader whose root is this page and whose parentValues holds only
        /// this page. The header and end rows both use OnlineProduktionTemplateLoader, so they get
        /// the same kind of content.
        /// </summary>
        private object LoadOnlineProduktionHeaderPosition() => new OnlineProduktionTemplateLoader { root = this, parentValues = new object[] { this } }.LoadDataTemplate();
        private object LoadOnlineProduktionEndePosition() => new OnlineProduktionTemplateLoader { root = this, parentValues = new object[] { this } }.LoadDataTemplate();
        /// <summary>
        /// These call CreateContent on a fresh template object each time, so every row gets its own
        /// content instance.
        /// </summary>
        private object LoadKommStartPosition() => CreateKommissionierungStartTemplate().CreateContent();
        private object LoadKommEndePosition() => CreateKommissionierungEndeTemplate().CreateContent();
        private object LoadVerbundPosition() => CreateVerbundCell();
        private object LoadVerbundEndePosition() => new VerbundEndeTemplateLoader { root = this, parentValues = new object[] { this } }.LoadDataTemplate();
        /// <summary>
        /// LoadStandardPosition and LoadInventurLeerLagerplatzPosition both return
        /// CreatePositionCell, so those two row kinds look the same.
        /// </summary>
        private object LoadStandardPosition() => CreatePositionCell();
        private object LoadSollBelegPosition() => PositionDataTemplate().CreateContent();
        private object LoadInventurLeerLagerplatzPosition() => CreatePositionCell();
        private object LoadGroupHeader() => CreateCaptionTemplate().CreateContent();
    }

    public partial class BelegPositiondetailsPage
    {
        private sealed partial class ChargenTemplateLoader { internal object[] parentValues; }
    }

    public partial class MdeBelegInfoPage
    {
        private sealed partial class KommissionierungEndeTemplateLoader { internal object[] parentValues; }
    }

    public partial class ErfassungColliPage
    {
        private sealed class ColliTemplateLoader
        {
            internal object[] parentValues;
            internal ErfassungColliPage root;
            /// <summary>
            /// Each call creates a new ColliCellLoader and returns whatever that loader produces.
            /// </summary>
            internal object LoadDataTemplate() => new ColliCellLoader().LoadDataTemplate();
        }
    }

    public partial class ArtikelMultiSelectPage
    {
        private sealed class ArtikelVariantenBestandTemplateLoader
        {
            internal object[] parentValues;
            internal ArtikelMultiSelectPage root;
            /// <summary>
            /// This hands off to the page itself, so root must be set before the call. A loader
            /// built without root throws NullReferenceException here.
            /// </summary>
            internal object LoadDataTemplate() => root.LoadDataTemplate();
        }

        private sealed class ArtikelBestandTemplateLoader
        {
            internal object[] parentValues;
            internal ArtikelMultiSelectPage root;
            internal object LoadDataTemplate() => new ArtikelItemTemplate().LoadDataTemplate();
        }
    }

    public partial class SeriennummerPage
    {
        private sealed class SeriennummernLagerbestandTemplateLoader
        {
            internal object[] parentValues;
            internal SeriennummerPage root;
            internal object LoadDataTemplate() => new SeriennummerCellTemplate().LoadDataTemplate();
        }

        private sealed class GroupHeaderTemplateLoader
        {
            internal object[] parentValues;
            internal SeriennummerPage root;

            /// <summary>
            /// The label binds to "Key" on the cell's binding context, so a group object exposing
            /// Key shows that key in bold. Thickness(16, 4) gives 16 units of padding left and
            /// right and 4 units top and bottom.
            /// </summary>
            internal object LoadDataTemplate()
            {
                var caption = new Label { FontAttributes = FontAttributes.Bold, Padding = new Thickness(16, 4) };
                caption.SetBinding(Label.TextProperty, "Key");
                return new ViewCell { View = caption };
            }
        }
    }

    public partial class FaBelegZeitListPage
    {
        private sealed class ContentTemplateStarted : ViewCell
        {
            /// <summary>
            /// The loaded object is cast to ViewCell, and anything else throws
            /// InvalidCastException. Only its View is taken over, so the Started, Paused and
            /// NotStarted cells all share one layout.
            /// </summary>
            public ContentTemplateStarted() => View = ((ViewCell)new ItemTemplateLoader().LoadDataTemplate()).View;
        }

        private sealed class ContentTemplatePaused : ViewCell
        {
            public ContentTemplatePaused() => View = ((ViewCell)new ItemTemplateLoader().LoadDataTemplate()).View;
        }

        private sealed class ContentTemplateNotStarted : ViewCell
        {
            public ContentTemplateNotStarted() => View = ((ViewCell)new ItemTemplateLoader().LoadDataTemplate()).View;
        }
    }

    public partial class PpsZeiterfassungBatchListPage
    {
        private sealed class ArbeitsgangTemplateLoader
        {
            internal object[] parentValues;
            internal PpsZeiterfassungBatchListPage root;
            /// <summary>
            /// Like the article loader, this needs root; without it the call to
            /// CreateBatchItemTemplate fails with NullReferenceException.
            /// </summary>
            internal object LoadDataTemplate() => root.CreateBatchItemTemplate().CreateContent();
        }

        private sealed class RueckmeldungBatchTemplateLoader
        {
            internal object[] parentValues;
            internal PpsZeiterfassungBatchListPage root;
            internal object LoadDataTemplate() => new ItemTemplateLoader().LoadDataTemplate();
        }
    }

    public partial class PpsZeiterfassungBatchSelectFaPage
    {
        private ListView list;
        private sealed partial class ErfasstTemplateLoader { internal object[] parentValues; internal PpsZeiterfassungBatchSelectFaPage root; }
        private sealed partial class StammTemplateLoader { internal object[] parentValues; internal PpsZeiterfassungBatchSelectFaPage root; }
    }

    public partial class PaletteSelectPage
    {
        /// <summary>
        /// Vater and Misch palettes both resolve to LoadPaletteItemTemplate, so they render the
        /// same way.
        /// </summary>
        private object LoadVaterPaletteTemplate() => LoadPaletteItemTemplate();
        private object LoadMischPaletteTemplate() => LoadPaletteItemTemplate();
        private object LoadPalettePositionTemplate() => CreatePaletteItemTemplate().CreateContent();
    }
}

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage
    {
        // The stock loaders the tabs call, joined to the pieces that load the stock and take off
        // the reservations (BelegPositiondetailsPage.BestandReservierung).
        private Task InitArtikelBestandData() => SubstructReservierungArtikelBestandAsync();
        /// <summary>
        /// The Task is returned without awaiting it, so the caller's await observes completion and
        /// any fault of the subtracting task.
        /// </summary>
        private Task InitChargenBestandData() => SubstructReservierungChargenBestandAsync();
        private Task InitSerienNrBestand() => SubstructReservierungSeriennummernBestandAsync();
    }
}
