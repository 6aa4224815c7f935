using Xamarin.Forms;

// The font families the views name; the .ttf files beside this one are blank placeholders for
// the real font files of the device build.
[assembly: ExportFont("MaterialIcons-Regular.ttf", Alias = "MaterialIcons")]
[assembly: ExportFont("FontAwesome.ttf", Alias = "FontAwesome")]
[assembly: ExportFont("FA-S.ttf", Alias = "FA-S")]
[assembly: ExportFont("Roboto-Regular.ttf", Alias = "Roboto")]
