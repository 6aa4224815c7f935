/*
 * A tappable tile whose five bindable properties drive a layout defined in XAML. Change callbacks
 * copy the icon text, title text and colour straight into the named children icon, title and
 * mainFrame. A tap on mainFrame runs the bound command with the bound parameter. Xamarin.Forms
 * does not raise propertyChanged for a property's default value, so the children keep their XAML
 * values until a different value is set.
 */
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BelegBereichButton : ContentView
    {
        /// <summary>
        /// Icon text for the icon label, empty by default; the callback below copies each new value
        /// into icon.Text.
        /// </summary>
        public static readonly BindableProperty IconCodeProperty = BindableProperty.Create(
            "IconCode",
            typeof(string),
            typeof(BelegBereichButton),
            string.Empty,
            BindingMode.TwoWay,
            propertyChanged: IconCodePropertyChanged);

        public static readonly BindableProperty TitleTextProperty = BindableProperty.Create(
            "TitleText",
            typeof(string),
            typeof(BelegBereichButton),
            "Unbekannt",
            BindingMode.TwoWay,
            propertyChanged: TitleTextPropertyChanged);

        public static readonly BindableProperty ButtonColorProperty = BindableProperty.Create(
            "ButtonColor",
            typeof(Color),
            typeof(BelegBereichButton),
            Color.Transparent,
            BindingMode.TwoWay,
            propertyChanged: ButtonColorPropertyChanged);

        /// <summary>
        /// There is no change callback: the command and its parameter are read only when a tap
        /// happens, so a rebinding applies to the next tap without rewiring the recognizer.
        /// </summary>
        public static readonly BindableProperty TappedCommandProperty = BindableProperty.Create(
            "TappedCommand",
            typeof(ICommand),
            typeof(BelegBereichButton),
            default,
            BindingMode.TwoWay);

        public static readonly BindableProperty TappedCommandParameterProperty = BindableProperty.Create(
            "TappedCommandParameter",
            typeof(object),
            typeof(BelegBereichButton),
            default,
            BindingMode.TwoWay);


        public string IconCode
        {
            get => (string)GetValue(IconCodeProperty);
            set => SetValue(IconCodeProperty, value);
        }

        public string TitleText
        {
            get => (string)GetValue(TitleTextProperty);
            set => SetValue(TitleTextProperty, value);
        }

        public Color ButtonColor
        {
            get => (Color)GetValue(ButtonColorProperty);
            set => SetValue(ButtonColorProperty, value);
        }

        public ICommand TappedCommand
        {
            get => (ICommand)GetValue(TappedCommandProperty);
            set => SetValue(TappedCommandProperty, value);
        }

        public object TappedCommandParameter
        {
            get => GetValue(TappedCommandParameterProperty);
            set => SetValue(TappedCommandParameterProperty, value);
        }

        private static void IconCodePropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var button = (BelegBereichButton)bindable;
            // A null value clears the label instead of throwing.
            button.icon.Text = newValue?.ToString();
        }

        private static void TitleTextPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var button = (BelegBereichButton)bindable;
            button.title.Text = newValue?.ToString();
        }

        private static void ButtonColorPropertyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var button = (BelegBereichButton)bindable;
            // The same colour goes to both the frame background and the icon glyph. The unboxing
            // cast expects the Color type declared above.
            button.mainFrame.BackgroundColor = (Color)newValue;
            button.icon.TextColor = (Color)newValue;
        }


        public BelegBereichButton()
        {
            InitializeComponent();
            // This must run after InitializeComponent, because mainFrame exists only once the XAML
            // is loaded.
            mainFrame.GestureRecognizers.Add(new TapGestureRecognizer
            {
                Command = new Command(() =>
                {
                    // With no command bound, a tap does nothing. CanExecute is not consulted;
                    // Execute is called directly.
                    TappedCommand?.Execute(TappedCommandParameter);
                })
            });
        }
    }
}
