/*
 * Declares a popup whose look and actions come from bindable properties: a message, an optional
 * view held in ActionsPlaceHolder, and for each of three actions (Yes, No, Cancel) a background
 * colour, text colour, icon, caption and command. Every property follows one pattern: a static
 * BindableProperty registered with a default value and a default binding mode, plus an instance
 * property that reads and writes it through GetValue and SetValue. The XAML loaded by the
 * constructor consumes these values. Defaults are computed once, when the type is first used, and
 * are then shared by every instance.
 */
using System.Windows.Input;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DialogBasePopUp : Popup
    {
        /// <summary>
        /// This is a plain auto-property, not a BindableProperty, so setting it raises no
        /// property-change notification and bindings that read it do not see later changes.
        /// </summary>
        public bool IsBusy { get; set; } = false;
        /// <summary>
        /// OneWay is the mode used by bindings on this property that name no mode, so values flow
        /// from the source into the popup but not back. With default(View) the placeholder is null
        /// until a view is assigned.
        /// </summary>
        public static readonly BindableProperty ActionsPlaceHolderProperty =
            BindableProperty.Create(
                nameof(ActionsPlaceHolder),
                typeof(View),
                typeof(DialogBasePopUp),
                default(View),
                BindingMode.OneWay
                );
        public View ActionsPlaceHolder
        {
            get { return (View)GetValue(ActionsPlaceHolderProperty); }
            set { SetValue(ActionsPlaceHolderProperty, value); }
        }

        /// <summary>
        /// The default text is read from AppResources.AreYouSure once, when the static field is
        /// initialised, so a later change to what that property returns does not change this
        /// default. TwoWay makes bindings that name no mode push changes made here back to their
        /// source.
        /// </summary>
        public static readonly BindableProperty MessageProperty =
            BindableProperty.Create(
                nameof(Message),
                typeof(string),
                typeof(DialogBasePopUp),
                global::belnetor.Mde.Next.Resources.AppResources.AreYouSure,
                BindingMode.TwoWay
                );
        public string Message
        {
            get { return (string)GetValue(MessageProperty); }
            set { SetValue(MessageProperty, value); }
        }

        /// <summary>
        /// Application.Current.Resources["Interactive"] is read during static initialisation.
        /// Application.Current must therefore exist and hold a Color under that key before this
        /// type is first touched, or initialising the type fails and no DialogBasePopUp can be
        /// created. The colour captured at that moment stays the default even if the resource is
        /// replaced later.
        /// </summary>
        public static readonly BindableProperty YesColorProperty =
            BindableProperty.Create(
                nameof(YesColor),
                typeof(Color),
                typeof(DialogBasePopUp),
                (Color)Application.Current.Resources["Interactive"],
                BindingMode.TwoWay
                );
        public Color YesColor
        {
            get { return (Color)GetValue(YesColorProperty); }
            set { SetValue(YesColorProperty, value); }
        }

        /// <summary>
        /// A fixed white default that does not depend on application resources, unlike the
        /// background colour above.
        /// </summary>
        public static readonly BindableProperty YesTextColorProperty =
            BindableProperty.Create(
                nameof(YesTextColor),
                typeof(Color),
                typeof(DialogBasePopUp),
                Color.White,
                BindingMode.TwoWay
                );
        public Color YesTextColor
        {
            get { return (Color)GetValue(YesTextColorProperty); }
            set { SetValue(YesTextColorProperty, value); }
        }

        /// <summary>
        /// Null by default, so no icon string is supplied unless a caller or binding sets one.
        /// </summary>
        public static readonly BindableProperty YesIconProperty =
            BindableProperty.Create(
                nameof(YesIcon),
                typeof(string),
                typeof(DialogBasePopUp),
                default(string),
                BindingMode.TwoWay
                );
        public string YesIcon
        {
            get { return (string)GetValue(YesIconProperty); }
            set { SetValue(YesIconProperty, value); }
        }

        /// <summary>
        /// The default caption comes from AppResources.DialogYes and is read once at type
        /// initialisation, like the other resource-backed defaults.
        /// </summary>
        public static readonly BindableProperty YesCaptionProperty =
            BindableProperty.Create(
                nameof(YesCaption),
                typeof(string),
                typeof(DialogBasePopUp),
                global::belnetor.Mde.Next.Resources.AppResources.DialogYes,
                BindingMode.TwoWay
                );
        public string YesCaption
        {
            get { return (string)GetValue(YesCaptionProperty); }
            set { SetValue(YesCaptionProperty, value); }
        }

        /// <summary>
        /// Null by default, so this property supplies no Yes action until a command is assigned or
        /// bound.
        /// </summary>
        public static readonly BindableProperty YesCommandProperty =
            BindableProperty.Create(
                nameof(YesCommand),
                typeof(ICommand),
                typeof(DialogBasePopUp),
                default(ICommand),
                BindingMode.TwoWay
                );
        public ICommand YesCommand
        {
            get { return (ICommand)GetValue(YesCommandProperty); }
            set { SetValue(YesCommandProperty, value); }
        }

        /// <summary>
        /// This uses the same "Interactive" lookup as YesColor, and both are read at type
        /// initialisation, so the two defaults are the same colour.
        /// </summary>
        public static readonly BindableProperty NoColorProperty =
            BindableProperty.Create(
                nameof(NoColor),
                typeof(Color),
                typeof(DialogBasePopUp),
                (Color)Application.Current.Resources["Interactive"],
            BindingMode.TwoWay
                );
        public Color NoColor
        {
            get { return (Color)GetValue(NoColorProperty); }
            set { SetValue(NoColorProperty, value); }
        }

        /// <summary>
        /// The white default matches YesTextColor and CancelTextColor.
        /// </summary>
        public static readonly BindableProperty NoTextColorProperty =
            BindableProperty.Create(
                nameof(NoTextColor),
                typeof(Color),
                typeof(DialogBasePopUp),
                Color.White,
                BindingMode.TwoWay
                );
        public Color NoTextColor
        {
            get { return (Color)GetValue(NoTextColorProperty); }
            set { SetValue(NoTextColorProperty, value); }
        }

        public static readonly BindableProperty NoIconProperty =
            BindableProperty.Create(
                nameof(NoIcon),
                typeof(string),
                typeof(DialogBasePopUp),
                default(string),
                BindingMode.TwoWay
                );
        public string NoIcon
        {
            get { return (string)GetValue(NoIconProperty); }
            set { SetValue(NoIconProperty, value); }
        }

        /// <summary>
        /// The default caption comes from AppResources.DialogNo and is fixed at type
        /// initialisation.
        /// </summary>
        public static readonly BindableProperty NoCaptionProperty =
            BindableProperty.Create(
                nameof(NoCaption),
                typeof(string),
                typeof(DialogBasePopUp),
                global::belnetor.Mde.Next.Resources.AppResources.DialogNo,
                BindingMode.TwoWay
                );
        public string NoCaption
        {
            get { return (string)GetValue(NoCaptionProperty); }
            set { SetValue(NoCaptionProperty, value); }
        }

        /// <summary>
        /// Null unless assigned or bound, like YesCommand.
        /// </summary>
        public static readonly BindableProperty NoCommandProperty =
            BindableProperty.Create(
                nameof(NoCommand),
                typeof(ICommand),
                typeof(DialogBasePopUp),
                default(ICommand),
                BindingMode.TwoWay
                );
        public ICommand NoCommand
        {
            get { return (ICommand)GetValue(NoCommandProperty); }
            set { SetValue(NoCommandProperty, value); }
        }

        /// <summary>
        /// This is the third lookup of the "Interactive" resource, giving Cancel the same default
        /// background as Yes and No.
        /// </summary>
        public static readonly BindableProperty CancelColorProperty =
            BindableProperty.Create(
                nameof(CancelColor),
                typeof(Color),
                typeof(DialogBasePopUp),
                (Color)Application.Current.Resources["Interactive"],
                BindingMode.TwoWay
                );
        public Color CancelColor
        {
            get { return (Color)GetValue(CancelColorProperty); }
            set { SetValue(CancelColorProperty, value); }
        }

        public static readonly BindableProperty CancelTextColorProperty =
            BindableProperty.Create(
                nameof(CancelTextColor),
                typeof(Color),
                typeof(DialogBasePopUp),
                Color.White,
                BindingMode.TwoWay
                );
        public Color CancelTextColor
        {
            get { return (Color)GetValue(CancelTextColorProperty); }
            set { SetValue(CancelTextColorProperty, value); }
        }


        public static readonly BindableProperty CancelIconProperty =
            BindableProperty.Create(
                nameof(CancelIcon),
                typeof(string),
                typeof(DialogBasePopUp),
                default(string),
                BindingMode.TwoWay
                );
        public string CancelIcon
        {
            get { return (string)GetValue(CancelIconProperty); }
            set { SetValue(CancelIconProperty, value); }
        }

        /// <summary>
        /// The default caption comes from AppResources.Cancel and is fixed at type initialisation.
        /// </summary>
        public static readonly BindableProperty CancelCaptionProperty =
            BindableProperty.Create(
                nameof(CancelCaption),
                typeof(string),
                typeof(DialogBasePopUp),
                global::belnetor.Mde.Next.Resources.AppResources.Cancel,
                BindingMode.TwoWay
                );
        public string CancelCaption
        {
            get { return (string)GetValue(CancelCaptionProperty); }
            set { SetValue(CancelCaptionProperty, value); }
        }

        /// <summary>
        /// Null by default. Because the mode is TwoWay, a binding that names no mode writes a
        /// command assigned here back to its source.
        /// </summary>
        public static readonly BindableProperty CancelCommandProperty =
            BindableProperty.Create(
                nameof(CancelCommand),
                typeof(ICommand),
                typeof(DialogBasePopUp),
                default(ICommand),
                BindingMode.TwoWay
                );
        public ICommand CancelCommand
        {
            get { return (ICommand)GetValue(CancelCommandProperty); }
            set { SetValue(CancelCommandProperty, value); }
        }

        public DialogBasePopUp()
        {
            // Builds the visual tree from the XAML compiled at build time, as requested by the
            // XamlCompilation attribute. Property defaults are already in effect because they
            // belong to the registered BindableProperty objects, so values set after construction
            // override them.
            InitializeComponent();
        }
    }
}
