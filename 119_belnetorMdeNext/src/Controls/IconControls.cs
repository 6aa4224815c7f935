/*
 * Builds tappable icon-and-text controls. IconButton places two labels in a horizontal row, binds
 * their text, font size and colour to its own bindable properties, and turns a tap into
 * SendClicked, which raises Clicked and then runs Command. IconedButton wraps one IconButton in a
 * Frame and binds six of those properties from itself onto the inner button, so values set on the
 * frame flow down to it. FlyoutMenuItem is an IconButton with menu padding, spacing and font size,
 * plus a TargetType that it only stores.
 */
using System;
using System.Windows.Input;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Controls
{
    /// <summary>Icon (MaterialIcons code) and text side by side, tappable; runs Command.</summary>
    public class IconButton : StackLayout
    {
        public static readonly BindableProperty IconCodeProperty = BindableProperty.Create(nameof(IconCode), typeof(string), typeof(IconButton), string.Empty);
        public static readonly BindableProperty IconSizeProperty = BindableProperty.Create(nameof(IconSize), typeof(double), typeof(IconButton), 24d);
        public static readonly BindableProperty TextProperty = BindableProperty.Create(nameof(Text), typeof(string), typeof(IconButton), string.Empty);
        public static readonly BindableProperty TextColorProperty = BindableProperty.Create(nameof(TextColor), typeof(Color), typeof(IconButton), Color.Default);
        public static readonly BindableProperty FontSizeProperty = BindableProperty.Create(nameof(FontSize), typeof(double), typeof(IconButton), 14d);
        public static readonly BindableProperty CommandProperty = BindableProperty.Create(nameof(Command), typeof(ICommand), typeof(IconButton));
        public static readonly BindableProperty CommandParameterProperty = BindableProperty.Create(nameof(CommandParameter), typeof(object), typeof(IconButton));

        public IconButton()
        {
            Orientation = StackOrientation.Horizontal;
            // The icon label draws IconCode in the MaterialIcons font, so the code renders as a
            // glyph of that font rather than as readable text.
            var icon = new Label { FontFamily = "MaterialIcons", VerticalOptions = LayoutOptions.Center };
            // Each binding uses source: this, so the labels follow the control's own properties
            // whatever the BindingContext is.
            icon.SetBinding(Label.TextProperty, new Binding(nameof(IconCode), source: this));
            icon.SetBinding(Label.FontSizeProperty, new Binding(nameof(IconSize), source: this));
            icon.SetBinding(Label.TextColorProperty, new Binding(nameof(TextColor), source: this));
            var text = new Label { VerticalOptions = LayoutOptions.Center };
            text.SetBinding(Label.TextProperty, new Binding(nameof(Text), source: this));
            text.SetBinding(Label.FontSizeProperty, new Binding(nameof(FontSize), source: this));
            text.SetBinding(Label.TextColorProperty, new Binding(nameof(TextColor), source: this));
            Children.Add(icon);
            Children.Add(text);
            // Every tap goes through SendClicked, the same path a caller takes when it invokes the
            // method directly.
            GestureRecognizers.Add(new TapGestureRecognizer { Command = new Command(SendClicked) });
        }

        public string IconCode { get => (string)GetValue(IconCodeProperty); set => SetValue(IconCodeProperty, value); }
        public double IconSize { get => (double)GetValue(IconSizeProperty); set => SetValue(IconSizeProperty, value); }
        public string Text { get => (string)GetValue(TextProperty); set => SetValue(TextProperty, value); }
        public Color TextColor { get => (Color)GetValue(TextColorProperty); set => SetValue(TextColorProperty, value); }
        public double FontSize { get => (double)GetValue(FontSizeProperty); set => SetValue(FontSizeProperty, value); }
        public ICommand Command { get => (ICommand)GetValue(CommandProperty); set => SetValue(CommandProperty, value); }
        public object CommandParameter { get => GetValue(CommandParameterProperty); set => SetValue(CommandParameterProperty, value); }

        public event EventHandler Clicked;

        /// <summary>What a tap does.</summary>
        public void SendClicked()
        {
            // A disabled control ignores the tap completely: neither Clicked nor Command runs.
            if (!IsEnabled) return;
            Clicked?.Invoke(this, EventArgs.Empty);
            // Clicked fires first, then Command runs only if it is set and CanExecute returns true
            // for the same CommandParameter.
            if (Command?.CanExecute(CommandParameter) == true) Command.Execute(CommandParameter);
        }
    }

    /// <summary>A framed IconButton with its own fill and border colour (popup answers).</summary>
    public class IconedButton : Frame
    {
        /// <summary>
        /// Runs only when the value changes, so the frame keeps its own background until Color is
        /// set to something other than Color.Default.
        /// </summary>
        public static readonly BindableProperty ColorProperty = BindableProperty.Create(nameof(Color), typeof(Color), typeof(IconedButton), Color.Default,
            propertyChanged: (b, o, n) => ((IconedButton)b).BackgroundColor = (Color)n);
        /// <summary>
        /// These are the same property objects as IconButton's, so the defaults carry over: an
        /// empty IconCode and Text, IconSize 24 and FontSize 14.
        /// </summary>
        public static readonly BindableProperty IconCodeProperty = IconButton.IconCodeProperty;
        public static readonly BindableProperty IconSizeProperty = IconButton.IconSizeProperty;
        public static readonly BindableProperty TextProperty = IconButton.TextProperty;
        public static readonly BindableProperty TextColorProperty = IconButton.TextColorProperty;
        public static readonly BindableProperty FontSizeProperty = IconButton.FontSizeProperty;
        public static readonly BindableProperty CommandProperty = IconButton.CommandProperty;

        readonly IconButton _button = new IconButton { HorizontalOptions = LayoutOptions.Center, VerticalOptions = LayoutOptions.Center };

        public IconedButton()
        {
            Padding = new Thickness(8);
            HasShadow = false;
            Content = _button;
            // Binds each property by name from this frame to the inner button. CommandParameter is
            // not in the list, so the inner button always executes Command with a null parameter.
            foreach (var p in new[] { IconCodeProperty, IconSizeProperty, TextProperty, TextColorProperty, FontSizeProperty, CommandProperty })
                _button.SetBinding(p, new Binding(p.PropertyName, source: this));
        }

        public Color Color { get => (Color)GetValue(ColorProperty); set => SetValue(ColorProperty, value); }
        public string IconCode { get => (string)GetValue(IconCodeProperty); set => SetValue(IconCodeProperty, value); }
        public double IconSize { get => (double)GetValue(IconSizeProperty); set => SetValue(IconSizeProperty, value); }
        public string Text { get => (string)GetValue(TextProperty); set => SetValue(TextProperty, value); }
        public Color TextColor { get => (Color)GetValue(TextColorProperty); set => SetValue(TextColorProperty, value); }
        public double FontSize { get => (double)GetValue(FontSizeProperty); set => SetValue(FontSizeProperty, value); }
        public ICommand Command { get => (ICommand)GetValue(CommandProperty); set => SetValue(CommandProperty, value); }

        /// <summary>
        /// Delegates to the inner button, so the enabled check, the Clicked event and the command
        /// are the inner button's.
        /// </summary>
        public void SendClicked() => _button.SendClicked();
    }

    /// <summary>One entry of the flyout menu; a tap raises Clicked, TargetType names the page it opens.</summary>
    public class FlyoutMenuItem : IconButton
    {
        /// <summary>
        /// Only stored here; nothing in this class reads it.
        /// </summary>
        public Type TargetType { get; set; }

        public FlyoutMenuItem()
        {
            // Set in the constructor after the base constructor has run, so they replace
            // IconButton's defaults, such as FontSize 14 becoming 18. Values set later in XAML or
            // in an initializer still override them.
            Padding = new Thickness(16, 10);
            Spacing = 16;
            FontSize = 18;
        }
    }
}
