/*
 * Page that displays a picture supplied as a byte array, with a title and subtitle stored via
 * SetPicture after construction.
 */
using System.IO;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Controls;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PicturePage : ContentPage
    {
        public string TitleCaption { get; set; }
        public string Subtitle { get; set; }

        public PicturePage()
        {
            InitializeComponent();
        }

        public void SetPicture(string titleCaption, string subTitle, byte[] picture)
        {
            TitleCaption = titleCaption;
            Subtitle = subTitle;
            // The factory wraps the array in a new MemoryStream each time the image loads, so a
            // null array fails only at load time.
            imagePhoto.Source = ImageSource.FromStream(() => new MemoryStream(picture));
        }

    }
}
