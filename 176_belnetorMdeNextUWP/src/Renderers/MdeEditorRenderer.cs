/*
 * Customizes how the Xamarin.Forms Editor control is drawn on UWP. On first attach, the native
 * text box gets a transparent background and no border. The transparent background is set again
 * each time the box gets focus. When the Editor's IsFocused property changes and the box actually
 * holds focus, all of its text is selected with an opaque black highlight.
 */
using static Xamarin.Forms.Platform.UWP.WindowsBasePage;
using WFColor = Windows.UI.Color;
using WSolidColorBrush = Windows.UI.Xaml.Media.SolidColorBrush;

namespace belnetor.Mde.Next.UWP.Renderers
{
    public class MdeEditorRenderer : Xamarin.Forms.Platform.UWP.EditorRenderer
    {
        protected override void OnElementChanged(Xamarin.Forms.Platform.UWP.ElementChangedEventArgs<Xamarin.Forms.Editor> e)
        {
            base.OnElementChanged(e);

            // A null OldElement means the native control is being set up for the first time, so
            // the style and the event handler are attached only once.
            if (e.OldElement == null)
            {
                Control.Background = new WSolidColorBrush(WFColor.FromArgb(0x00, 0x00, 0x00, 0x00));
                Control.BorderThickness = new Windows.UI.Xaml.Thickness(0);
                // Focusing the box can change its background, so the transparent brush (alpha
                // 0x00) is applied again on each FocusEngaged.
                Control.FocusEngaged += (s, args) => Control.Background = new WSolidColorBrush(WFColor.FromArgb(0x00, 0x00, 0x00, 0x00));
            }
        }

        protected override void OnElementPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            base.OnElementPropertyChanged(sender, e);

            if (e.PropertyName == nameof(Xamarin.Forms.Editor.IsFocused))
            {
                // IsFocused is raised both when focus is gained and when it is lost, so the check
                // on FocusState keeps selection to the gained case.
                if (Control != null && Control.FocusState != Windows.UI.Xaml.FocusState.Unfocused)
                {
                    Control.SelectAll();
                    Control.SelectionHighlightColor = new WSolidColorBrush(WFColor.FromArgb(0xFF, 0x00, 0x00, 0x00));
                }
            }
        }
    }
}
