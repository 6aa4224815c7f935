/*
 * Builds the application-wide resource dictionary in code. InitializeComponent fills Resources in
 * three passes: named colours, then implicit styles plus a converter, then data templates keyed by
 * name. Pages and views can then fetch any of these by key with StaticResource or DynamicResource,
 * so a key must be added here before a page looks it up. Every entry uses ResourceDictionary.Add,
 * so each string key, and each implicit style's target type, may appear only once.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Data;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Configuration;
using belnetor.Extensions.DataSync;
using belnetor.Mde.Next.Services;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.CommunityToolkit.UI.Views.Options;
using Microsoft.Extensions.Logging.Debug;
using belnetor.Mde.Next.Views;
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        #region App Methods

        /// <summary>
        /// Runs the three registration passes in order; none of them reads an entry added by
        /// another, so each one only adds to the shared Resources dictionary.
        /// </summary>
        private void InitializeComponent()
        {
            AddColors();
            AddStyles();
            AddDataTemplates();
        }

        /// <summary>
        /// Registers every palette colour under a string key. FromRgb takes 0–255 channel values
        /// and stores them as fractions, so (8, 28, 69) becomes roughly (0.031, 0.110, 0.271).
        /// </summary>
        private void AddColors()
        {
            Resources.Add("BlueDarkest", Color.FromRgb(8, 28, 69));
            Resources.Add("White", Color.White);
            Resources.Add("GrayDarker", Color.FromRgb(77, 88, 101));
            // Alpha 140 of 255 gives about 55% opacity over the same grey as GrayDarker.
            Resources.Add("GrayDarkerTranspanent", Color.FromRgba(77, 88, 101, 140));
            Resources.Add("Gray", Color.FromRgb(133, 147, 162));
            Resources.Add("GrayLightest", Color.FromRgb(233, 235, 236));
            Resources.Add("Disabled", Color.FromRgb(160, 160, 160));
            Resources.Add("Interactive", Color.FromRgb(66, 122, 224));
            Resources.Add("Blue", Color.FromRgb(182, 204, 249));
            Resources.Add("BlueLight", Color.FromRgb(212, 225, 252));
            Resources.Add("BlueLighter", Color.FromRgb(227, 236, 253));
            Resources.Add("Error", Color.FromRgb(231, 76, 60));
            Resources.Add("Warning", Color.FromRgb(255, 185, 15));
            Resources.Add("Success", Color.FromRgb(46, 184, 103));
            Resources.Add("SuccessLight", Color.FromRgb(197, 240, 209));
            Resources.Add("Highlight1", Color.FromRgb(255, 237, 76));
            Resources.Add("Highlight2", Color.FromRgb(255, 97, 97));
            Resources.Add("Highlight3", Color.FromRgb(10, 214, 255));
            Resources.Add("Highlight4", Color.FromRgb(255, 0, 255));
            Resources.Add("Highlight8", Color.FromRgb(169, 235, 15));
            // These keys repeat the RGB of BlueDarkest and White but are separate entries, so a
            // change here affects only the views bound to these keys.
            Resources.Add("NavigationBarColor", Color.FromRgb(8, 28, 69));
            Resources.Add("NavigationBarTextColor", Color.White);
            Resources.Add("NormalTextColor", Color.FromRgb(8, 28, 69));
            // Colours keyed by area name, presumably used to tint items by the area they belong
            // to.
            Resources.Add("Sonderbelege", Color.FromRgb(255, 193, 148));
            Resources.Add("Verkauf", Color.FromRgb(175, 235, 153));
            Resources.Add("Einkauf", Color.FromRgb(250, 218, 102));
            Resources.Add("Etikettierung", Color.FromRgb(220, 184, 250));
            Resources.Add("Lager", Color.FromRgb(124, 223, 219));
            Resources.Add("Produktion", Color.FromRgb(173, 182, 255));
            Resources.Add("QS", Color.FromRgb(186, 214, 229));
            Resources.Add("BDE", Color.FromRgb(251, 204, 209));
            // separator colour of lists (MdeBelegInfoPage)
            Resources.Add("LineColor", Color.FromRgb(212, 225, 252));
        }

        /// <summary>
        /// Styles added without a key become implicit styles keyed by target type. They apply to
        /// every Label, Button and Entry that sets no explicit Style, but not to subclasses of
        /// those types.
        /// </summary>
        private void AddStyles()
        {
            Style labelStyle = new Style(typeof(Label));
            labelStyle.Setters.Add(new Setter { Property = Label.FontFamilyProperty, Value = "Roboto" });
            Resources.Add(labelStyle);

            Style buttonStyle = new Style(typeof(Button));
            buttonStyle.Setters.Add(new Setter { Property = Button.FontFamilyProperty, Value = "Roboto" });
            // The d suffix boxes the value as a double, matching the double type of
            // MinimumHeightRequest. This gives buttons a minimum height request of 48 units.
            buttonStyle.Setters.Add(new Setter { Property = VisualElement.MinimumHeightRequestProperty, Value = 48d });
            Resources.Add(buttonStyle);

            Style entryStyle = new Style(typeof(Entry));
            entryStyle.Setters.Add(new Setter { Property = Entry.FontFamilyProperty, Value = "Roboto" });
            Resources.Add(entryStyle);

            // Keyed so bindings can reference it as a StaticResource converter.
            Resources.Add("IsNotNullOrEmptyConverter", new Xamarin.CommunityToolkit.Converters.IsNotNullOrEmptyConverter());
        }

        /// <summary>
        /// Each DataTemplate wraps a factory method, and the template calls that factory to create
        /// fresh content each time it is instantiated, for example once per list item. The string
        /// key is the name that views and template selectors use to choose a layout.
        /// </summary>
        private void AddDataTemplates()
        {
            // SollBeleg and ErfassteBeleg are separate layouts, each built by its own factory.
            Resources.Add("SollBeleg", new DataTemplate(LoadSollBelegTemplate));
            Resources.Add("ErfassteBeleg", new DataTemplate(LoadErfassteBelegTemplate));
            Resources.Add("BelegFaAsSollbeleg", new DataTemplate(LoadBelegFaAsSollbelegTemplate));
            Resources.Add("LadungstraegerDataTemplate", new DataTemplate(LoadLadungstraegerTemplate));
            Resources.Add("BelegFa", new DataTemplate(LoadBelegFaTemplate));
            Resources.Add("PpsZeitFaBelegPosition", new DataTemplate(LoadPpsZeitFaBelegPositionTemplate));
            Resources.Add("DataConnection", new DataTemplate(LoadDataConnectionTemplate));
            Resources.Add("Language", new DataTemplate(LoadLanguageTemplate));
            Resources.Add("HandMode", new DataTemplate(LoadHandModeTemplate));
            Resources.Add("MdeFarbe", new DataTemplate(LoadMdeFarbeTemplate));
            Resources.Add("User", new DataTemplate(LoadUserTemplate));
            Resources.Add("Arbeitsplatz", new DataTemplate(LoadArbeitsplatzTemplate));
            Resources.Add("LagerPlatz", new DataTemplate(LoadLagerPlatzTemplate));
            Resources.Add("Mengeart", new DataTemplate(LoadMengeartTemplate));
            Resources.Add("Belegart", new DataTemplate(LoadBelegartTemplate));
            Resources.Add("ArtikelBestand", new DataTemplate(LoadArtikelBestandTemplate));
            Resources.Add("ArtikelSearch", new DataTemplate(LoadArtikelSearchTemplate));
            Resources.Add("ArtikelVariantenSearch", new DataTemplate(LoadArtikelVariantenSearchTemplate));
            Resources.Add("ArtikelMatchcodeVariantenSearch", new DataTemplate(LoadArtikelMatchcodeVariantenSearchTemplate));
            Resources.Add("ArtikelVariantenBestand", new DataTemplate(LoadArtikelVariantenBestandTemplate));
            Resources.Add("PalettenBestand", new DataTemplate(LoadPalettenBestandTemplate));
            Resources.Add("PalettenSelect", new DataTemplate(LoadPalettenSelectTemplate));
            Resources.Add("PalettenVarianteBestand", new DataTemplate(LoadPalettenVarianteBestandTemplate));
            Resources.Add("Mitarbeiter", new DataTemplate(LoadMitarbeiterTemplate));
            // The two CreatedArtikelList keys use different factories, so a change to one layout
            // leaves the other unchanged.
            Resources.Add("CreatedArtikelListSollBeleg", new DataTemplate(LoadCreatedArtikelListSollBelegTemplate));
            Resources.Add("CreatedArtikelList", new DataTemplate(LoadCreatedArtikelListTemplate));
            // Both Select templates carry a DataTemplate suffix in their key, so lookups must
            // include that suffix.
            Resources.Add("SelectStringDataTemplate", new DataTemplate(LoadSelectStringTemplate));
            Resources.Add("SelectGruppenItemDataTemplate", new DataTemplate(LoadSelectGruppenItemTemplate));
            Resources.Add("AbfVorgangSearch", new DataTemplate(LoadAbfVorgangSearchTemplate));
        }

        #endregion App Methods
    }
}
