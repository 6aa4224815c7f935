/*
 * Supplies the cell factories that the DataTemplates registered in AddDataTemplates call each time
 * a list shows an item. Some factories hand on to other builders in App, namely
 * BelegTemplateLoader, MdeTemplateLoader and the Create*Template methods. Most call ListCell with
 * the property paths to bind. ListCell reads colours from Resources, so AddColors must have run
 * first, which InitializeComponent ensures.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
    /// <summary>
    /// The DataTemplate factories that App.Resources.xaml.cs registers. Where a piece of App already holds
    /// the cell under another name, the factory hands on to it; the other cells (their pieces are
    /// left out of the build) are the plain list cell the pieces share: a bold first line, further
    /// lines in gray, a separator below.
    /// </summary>
    public partial class App
    {
        /// <summary>
        /// These three factories call the same loader, so the three lists show identical cells.
        /// </summary>
        private object LoadSollBelegTemplate() => new BelegTemplateLoader().LoadDataTemplate();
        private object LoadErfassteBelegTemplate() => new BelegTemplateLoader().LoadDataTemplate();
        private object LoadBelegFaAsSollbelegTemplate() => new BelegTemplateLoader().LoadDataTemplate();
        private object LoadLadungstraegerTemplate() => ListCell("Ladungstraeger", "Bezeichnung");
        private object LoadBelegFaTemplate() => ListCell("Matchcode", "Sollstarttermin", "BelId");
        private object LoadPpsZeitFaBelegPositionTemplate() => ListCell("Matchcode", "RessourceNummer", "AGMatchcode");
        private object LoadDataConnectionTemplate() => ListCell("Description");
        private object LoadLanguageTemplate() => ListCell("Name");
        private object LoadHandModeTemplate() => ListCell("Name");
        private object LoadMdeFarbeTemplate() => ListCell("Bezeichnung", "FarbeIdHex");
        private object LoadUserTemplate() => ListCell("UserName", "Description");
        /// <summary>
        /// CreateContent builds a fresh view on each call, so every item gets its own cell.
        /// </summary>
        private object LoadArbeitsplatzTemplate() => CreateArbeitsplatzTemplate().CreateContent();
        private object LoadLagerPlatzTemplate() => ListCell("Platzbezeichnung", "Lagerkennung");
        private object LoadMengeartTemplate() => ListCell("Bezeichnung");
        private object LoadBelegartTemplate() => new MdeTemplateLoader().LoadDataTemplate();
        private object LoadArtikelBestandTemplate() => ListCell("Artikelnummer", "Matchcode", "AuspraegungText", "BestandDisplay");
        private object LoadArtikelSearchTemplate() => CreateArticleCellTemplate().CreateContent();
        private object LoadArtikelVariantenSearchTemplate() => CreateArticleVariantTemplate().CreateContent();
        private object LoadArtikelMatchcodeVariantenSearchTemplate() => ListCell("Matchcode", "Artikelnummer", "AuspraegungText");
        private object LoadArtikelVariantenBestandTemplate() => ListCell("Artikelnummer", "Matchcode", "AuspraegungText", "BestandDisplay");
        private object LoadPalettenBestandTemplate() => CreateBestandItemTemplate().CreateContent();
        private object LoadPalettenSelectTemplate() => ListCell("Versandeinheit", "Herstellungsdatum");
        private object LoadPalettenVarianteBestandTemplate() => CreateBestandItemTemplate().CreateContent();
        private object LoadMitarbeiterTemplate() => ListCell("Matchcode", "Nummer");
        private object LoadCreatedArtikelListSollBelegTemplate() => CreateListItemTemplate().CreateContent();
        private object LoadCreatedArtikelListTemplate() => CreateListItemTemplate().CreateContent();
        /// <summary>
        /// The path "." binds to the item itself, so each entry of a plain string list is shown as
        /// its text.
        /// </summary>
        private object LoadSelectStringTemplate() => ListCell(".");
        private object LoadSelectGruppenItemTemplate() => ListCell("Bezeichnung", "Gruppe");
        private object LoadAbfVorgangSearchTemplate() => LoadDataTemplate().CreateContent();

        /// <summary>
        /// Adds one label per path, in the given order. With no paths, the cell holds only the
        /// separator.
        /// </summary>
        private ViewCell ListCell(params string[] paths)
        {
            // A bottom padding of 0 lets the separator sit directly under the last line, and
            // Spacing 0 packs the lines together.
            var layout = new StackLayout { Padding = new Thickness(16, 8, 16, 0), Spacing = 0 };
            for (int i = 0; i < paths.Length; i++)
            {
                // Index 0 gets size 18 in BlueDarkest and later lines get size 16 in GrayDarker,
                // all bold and cut at the end when too long. For example, ListCell("Matchcode",
                // "Nummer") gives a size-18 Matchcode line over a size-16 Nummer line.
                var label = new Label
                {
                    FontSize = i == 0 ? 18 : 16,
                    FontAttributes = FontAttributes.Bold,
                    TextColor = (Color)Resources[i == 0 ? "BlueDarkest" : "GrayDarker"],
                    LineBreakMode = LineBreakMode.TailTruncation
                };
                // The path resolves against the cell's binding context, which is the list item, so
                // a property the item lacks leaves the label empty.
                label.SetBinding(Label.TextProperty, paths[i]);
                layout.Children.Add(label);
            }
            // A missing BlueLight key throws KeyNotFoundException, and a value that is not a Color
            // throws InvalidCastException.
            layout.Children.Add(new BoxView { BackgroundColor = (Color)Resources["BlueLight"], HeightRequest = 1 });
            return new ViewCell { View = layout };
        }
    }
}
