/*
 * A tappable checkbox view whose Checked state selects a color and an icon glyph, with the colors
 * read from application resources. Tapping toggles Checked unless IsReadonly is set. Each change
 * of Checked, whether from a tap, the setter or a binding, reaches HandleCheckedChanged, which
 * refreshes SelectionColor and SelectionIconCode and runs CheckedChangedCommand. Undo flips
 * Checked back while the IgnoreChangedCommand flag suppresses that command. Setting IsReadonly
 * recolors the frame border and both icons.
 */
using System;
using System.Windows.Input;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Controls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class IconedCheckBox : ContentView
    {
        public static readonly BindableProperty TextProperty = BindableProperty.Create(nameof(Text), typeof(string), typeof(IconedCheckBox), string.Empty, BindingMode.TwoWay);

        public static readonly BindableProperty FrameBorderColorProperty = BindableProperty.Create(nameof(FrameBorderColor), typeof(Color), typeof(IconedCheckBox), Color.Transparent, BindingMode.OneWay);

        public static readonly BindableProperty FrameBackgroundColorProperty = BindableProperty.Create(nameof(FrameBackgroundColor), typeof(Color), typeof(IconedCheckBox), Color.Transparent, BindingMode.OneWay);

        /// <summary>
        /// Two-way, so a tap that toggles the box writes back to the bound source. The callback is
        /// how binding-driven changes, which bypass the Checked setter, still refresh the derived
        /// properties.
        /// </summary>
        public static readonly BindableProperty CheckedProperty = BindableProperty.Create(nameof(Checked), typeof(bool), typeof(IconedCheckBox), false, BindingMode.TwoWay, propertyChanged: HandleCheckedChanged);

        public static readonly BindableProperty CheckedChangedCommandProperty = BindableProperty.Create(
            nameof(CheckedChangedCommand),
            typeof(ICommand),
            typeof(IconedEntry), null, BindingMode.OneWay);

        public static readonly BindableProperty IsReadonlyProperty = BindableProperty.Create(
            nameof(IsReadonly),
            typeof(bool),
            typeof(IconedEntry), false, BindingMode.TwoWay, propertyChanged: OnIsReadonlyChanged);

        /// <summary>
        /// Set only around Undo's toggle, so HandleCheckedChanged skips CheckedChangedCommand for
        /// that one change.
        /// </summary>
        protected bool IgnoreChangedCommand = false;

        public IconedCheckBox()
        {
            // Creates MainFrame, iconLeft and icon, which OnIsReadonlyChanged recolors.
            InitializeComponent();
        }

        public string Text
        {
            get => (string)GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }

        public Color FrameBorderColor
        {
            get => (Color)GetValue(FrameBorderColorProperty);
            set => SetValue(FrameBorderColorProperty, value);
        }

        public Color FrameBackgroundColor
        {
            get => (Color)GetValue(FrameBackgroundColorProperty);
            set => SetValue(FrameBackgroundColorProperty, value);
        }

        public bool Checked
        {
            get => (bool)GetValue(CheckedProperty);
            set
            {
                SetValue(CheckedProperty, value);
                // Raised here as well as in HandleCheckedChanged, so a direct set notifies twice,
                // while binding-driven changes rely on the callback alone.
                OnPropertyChanged(nameof(SelectionColor));
                OnPropertyChanged(nameof(SelectionIconCode));
            }
        }

        public bool IsReadonly
        {
            get { return (bool)GetValue(IsReadonlyProperty); }
            set
            {
                SetValue(IsReadonlyProperty, value);
            }
        }

        public ICommand CheckedChangedCommand
        {
            get => (ICommand)GetValue(CheckedChangedCommandProperty);
            set => SetValue(CheckedChangedCommandProperty, value);
        }

        public Color SelectionColor
        {
            // Interactive when checked, GrayDarker otherwise. Both are resource dictionary lookups
            // by key, so a missing key throws when the getter is read.
            get => Checked ? (Color)Application.Current.Resources["Interactive"] : (Color)Application.Current.Resources["GrayDarker"];
            // Ignores the assigned value and only prompts bound views to reread the getter.
            set => OnPropertyChanged(nameof(SelectionColor)); 
        }

        public string SelectionIconCode {
            get => Checked ? "\ue834" : "\ue835"; 
        }

        public void Undo()
        {
            // The command is skipped because the change callback runs synchronously inside
            // SetValue while the flag is true. For example, Checked true becomes false and no
            // command runs.
            IgnoreChangedCommand = true;
            Checked = !Checked;
            IgnoreChangedCommand = false;
        }

        static void HandleCheckedChanged(BindableObject bindable, object oldValue, object newValue)
        {
            // The callback fires only when the stored value actually differs, so setting Checked
            // to its current value runs no command.
            var ics = bindable as IconedCheckBox;
            ics.OnPropertyChanged(nameof(SelectionColor));
            ics.OnPropertyChanged(nameof(SelectionIconCode));
            if (!ics.IgnoreChangedCommand)
                ics.CheckedChangedCommand?.Execute(null);
        }
        
        static void OnIsReadonlyChanged(BindableObject bindable, object oldValue, object newValue)
        {
            var ico = bindable as IconedCheckBox;

            // True paints the border and both icons with the Disabled color. False restores the
            // border from FrameBorderColor and the icons to NormalTextColor.
            if ((bool)newValue)
            {
                var c =  (Color)Application.Current.Resources["Disabled"];
                ico.MainFrame.BorderColor = c;
                ico.iconLeft.TextColor = c;
                ico.icon.TextColor = c;
            }
            else
            {
                var c = (Color)Application.Current.Resources["NormalTextColor"];
                ico.MainFrame.BorderColor = ico.FrameBorderColor;
                ico.iconLeft.TextColor = c;
                ico.icon.TextColor = c;
            }
        }

        void TapGestureRecognizer_Tapped(object sender, EventArgs e)
        {
            // Taps while readonly are dropped. Otherwise the toggle flows through
            // HandleCheckedChanged and runs CheckedChangedCommand.
            if (IsReadonly)
                return;
            Checked = !Checked;
        }
    }
}
