// Stand-in for Xamarin.CommunityToolkit (not served by NuGet here): only what the MdeNext app
// uses. Localisation, commands, converters and behaviours do their real work; toasts, snack bars
// and popups have no renderer: they are recorded in Messages (what the person would see) and a
// popup waits for Dismiss as on a device.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Reflection;
using System.Resources;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.CommunityToolkit.Helpers;
using Xamarin.CommunityToolkit.UI.Views.Options;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using TypeConverter = Xamarin.Forms.TypeConverter;

[assembly: XmlnsDefinition("http://xamarin.com/schemas/2020/toolkit", "Xamarin.CommunityToolkit.Extensions")]
[assembly: XmlnsDefinition("http://xamarin.com/schemas/2020/toolkit", "Xamarin.CommunityToolkit.Converters")]
[assembly: XmlnsDefinition("http://xamarin.com/schemas/2020/toolkit", "Xamarin.CommunityToolkit.Behaviors")]
[assembly: XmlnsDefinition("http://xamarin.com/schemas/2020/toolkit", "Xamarin.CommunityToolkit.UI.Views")]
[assembly: XmlnsDefinition("http://xamarin.com/schemas/2020/toolkit", "Xamarin.CommunityToolkit.Helpers")]

namespace Xamarin.CommunityToolkit.Helpers
{
    public class LocalizationResourceManager : INotifyPropertyChanged
    {
        static readonly Lazy<LocalizationResourceManager> _current = new Lazy<LocalizationResourceManager>(() => new LocalizationResourceManager());
        ResourceManager _resourceManager;
        CultureInfo _currentCulture = CultureInfo.CurrentUICulture;

        public static LocalizationResourceManager Current => _current.Value;

        public event PropertyChangedEventHandler PropertyChanged;

        public void Init(ResourceManager resource) => _resourceManager = resource;

        public void Init(ResourceManager resource, CultureInfo initialCulture)
        {
            CurrentCulture = initialCulture;
            _resourceManager = resource;
        }

        public string GetValue(string text) =>
            (_resourceManager ?? throw new InvalidOperationException("Must call LocalizationResourceManager.Init first")).GetString(text, CurrentCulture);

        public string this[string text] => GetValue(text);

        public CultureInfo CurrentCulture
        {
            get => _currentCulture;
            set
            {
                if (Equals(_currentCulture, value)) return;
                _currentCulture = value;
                CultureInfo.CurrentUICulture = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(null));
            }
        }

        [Obsolete("Use CurrentCulture")]
        public void SetCulture(CultureInfo language) => CurrentCulture = language;
    }
}

namespace Xamarin.CommunityToolkit.Extensions
{
    using Xamarin.CommunityToolkit.UI.Views;

    [ContentProperty(nameof(Text))]
    public class TranslateExtension : IMarkupExtension<BindingBase>
    {
        public string Text { get; set; } = string.Empty;
        public string StringFormat { get; set; }

        object IMarkupExtension.ProvideValue(IServiceProvider serviceProvider) => ProvideValue(serviceProvider);

        public BindingBase ProvideValue(IServiceProvider serviceProvider) => new Binding
        {
            Mode = BindingMode.OneWay,
            Path = $"[{Text}]",
            Source = LocalizationResourceManager.Current,
            StringFormat = StringFormat
        };
    }

    /// <summary>A message shown as toast or snack bar (no renderer here: kept in Messages).</summary>
    public class ShownMessage
    {
        public string Kind { get; set; }
        public string Text { get; set; }
        public Color BackgroundColor { get; set; }
    }

    public static class VisualElementExtension
    {
        public static readonly List<ShownMessage> Messages = new List<ShownMessage>();

        /// <summary>
        /// Only records the message; nothing is drawn, unlike the toolkit, which renders the toast
        /// or snack bar on the page.
        /// </summary>
        static void Show(string kind, string text, Color background)
        {
            lock (Messages) Messages.Add(new ShownMessage { Kind = kind, Text = text, BackgroundColor = background });
        }

        /// <summary>
        /// The duration argument is ignored and the returned task is already finished, while the
        /// toolkit keeps the toast on screen for about that many milliseconds.
        /// </summary>
        public static Task DisplayToastAsync(this VisualElement element, string message, int durationMilliseconds = 3000)
        {
            Show("Toast", message, Color.Default);
            return Task.CompletedTask;
        }

        /// <summary>
        /// Only the message text and background colour are kept; Duration, IsRtl, CornerRadius and
        /// the message font, colour and padding have no effect here, whereas the toolkit applies
        /// them to the toast it shows.
        /// </summary>
        public static Task DisplayToastAsync(this VisualElement element, ToastOptions toastOptions)
        {
            Show("Toast", toastOptions?.MessageOptions?.Message, toastOptions?.BackgroundColor ?? Color.Default);
            return Task.CompletedTask;
        }

        /// <summary>The bar times out untouched: no action runs, false as on a device.</summary>
        public static Task<bool> DisplaySnackBarAsync(this VisualElement element, SnackBarOptions snackBarOptions)
        {
            // Actions are never offered or run and Duration is ignored, so the task gives false at
            // once; the toolkit keeps the bar up for its duration and runs an action the person
            // taps.
            Show("SnackBar", snackBarOptions?.MessageOptions?.Message, snackBarOptions?.BackgroundColor ?? Color.Default);
            return Task.FromResult(false);
        }
    }

    public static class NavigationExtensions
    {
        public static void ShowPopup(this INavigation navigation, BasePopup popup) => PopupHost.Show(popup);

        public static Task<object> ShowPopupAsync(this INavigation navigation, Popup popup)
        {
            PopupHost.Show(popup);
            return popup.Result;
        }

        public static Task<T> ShowPopupAsync<T>(this INavigation navigation, Popup<T> popup)
        {
            PopupHost.Show(popup);
            return popup.Result;
        }
    }
}

namespace Xamarin.CommunityToolkit.UI.Views.Options
{
    public class MessageOptions
    {
        public string Message { get; set; }
        public Color Foreground { get; set; } = Color.Default;
        public Font Font { get; set; } = Font.Default;
        public Thickness Padding { get; set; }
    }

    public class ToastOptions
    {
        public MessageOptions MessageOptions { get; set; } = new MessageOptions();
        public Color BackgroundColor { get; set; } = Color.Default;
        public bool IsRtl { get; set; }
        public TimeSpan Duration { get; set; } = TimeSpan.FromMilliseconds(3000);
        public Thickness CornerRadius { get; set; }
    }

    public class SnackBarActionOptions
    {
        public Func<Task> Action { get; set; }
        public string Text { get; set; }
        public Color ForegroundColor { get; set; } = Color.Default;
        public Color BackgroundColor { get; set; } = Color.Default;
        public Font Font { get; set; } = Font.Default;
        public Thickness Padding { get; set; }
    }

    public class SnackBarOptions : ToastOptions
    {
        public IEnumerable<SnackBarActionOptions> Actions { get; set; } = new SnackBarActionOptions[0];
    }
}

namespace Xamarin.CommunityToolkit.UI.Views
{
    /// <summary>Open popups (no renderer: a popup is open until it is dismissed).</summary>
    public static class PopupHost
    {
        public static readonly List<BasePopup> Open = new List<BasePopup>();

        /// <summary>
        /// Nothing appears on screen: the popup is only parented to the application and listed in
        /// Open until its Dismissed event fires, unlike the toolkit, which presents it over the
        /// current page.
        /// </summary>
        internal static void Show(BasePopup popup)
        {
            popup.Parent = Application.Current;
            lock (Open) Open.Add(popup);
            popup.Dismissed += (s, e) => { lock (Open) Open.Remove(popup); popup.Parent = null; };
        }
    }

    public class PopupDismissedEventArgs : EventArgs
    {
        public PopupDismissedEventArgs(object result) { Result = result; }
        public object Result { get; }
    }

    [ContentProperty(nameof(Content))]
    public abstract class BasePopup : VisualElement
    {
        public static readonly BindableProperty ContentProperty = BindableProperty.Create(nameof(Content), typeof(View), typeof(BasePopup), propertyChanged: (b, o, n) => { if (n is View v) v.Parent = (Element)b; });
        public static readonly BindableProperty ColorProperty = BindableProperty.Create(nameof(Color), typeof(Color), typeof(BasePopup), Color.Default);
        public static readonly BindableProperty SizeProperty = BindableProperty.Create(nameof(Size), typeof(Size), typeof(BasePopup), default(Size));
        public static readonly BindableProperty IsLightDismissEnabledProperty = BindableProperty.Create(nameof(IsLightDismissEnabled), typeof(bool), typeof(BasePopup), true);

        public View Content { get => (View)GetValue(ContentProperty); set => SetValue(ContentProperty, value); }
        public Color Color { get => (Color)GetValue(ColorProperty); set => SetValue(ColorProperty, value); }
        [Xamarin.Forms.TypeConverter(typeof(SizeTypeConverter))]
        public Size Size { get => (Size)GetValue(SizeProperty); set => SetValue(SizeProperty, value); }
        public bool IsLightDismissEnabled { get => (bool)GetValue(IsLightDismissEnabledProperty); set => SetValue(IsLightDismissEnabledProperty, value); }

        public event EventHandler<PopupDismissedEventArgs> Dismissed;

        protected void OnDismissed(object result) => Dismissed?.Invoke(this, new PopupDismissedEventArgs(result));

        protected override void OnBindingContextChanged()
        {
            base.OnBindingContextChanged();
            if (Content != null) SetInheritedBindingContext(Content, BindingContext);
        }
    }

    public abstract class Popup<T> : BasePopup
    {
        readonly TaskCompletionSource<T> _result = new TaskCompletionSource<T>();
        public Task<T> Result => _result.Task;

        public void Dismiss(T result)
        {
            _result.TrySetResult(result);
            OnDismissed(result);
        }

        protected virtual T GetLightDismissResult() => default(T);

        /// <summary>
        /// Only code calls this here; in the toolkit, a tap outside an open popup triggers the
        /// light dismiss.
        /// </summary>
        public void LightDismiss()
        {
            if (IsLightDismissEnabled) Dismiss(GetLightDismissResult());
        }
    }

    public class Popup : Popup<object>
    {
    }

    public class SizeTypeConverter : TypeConverter
    {
        public override object ConvertFromInvariantString(string value)
        {
            var parts = value.Split(',');
            return new Size(double.Parse(parts[0], CultureInfo.InvariantCulture), double.Parse(parts[1], CultureInfo.InvariantCulture));
        }
    }
}

namespace Xamarin.CommunityToolkit.Converters
{
    public abstract class ValueConverterExtension : BindableObject, IMarkupExtension<IValueConverter>
    {
        public IValueConverter ProvideValue(IServiceProvider serviceProvider) => (IValueConverter)this;
        object IMarkupExtension.ProvideValue(IServiceProvider serviceProvider) => this;
    }

    public class InvertedBoolConverter : ValueConverterExtension, IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) =>
            value is bool b ? !b : throw new ArgumentException("Value is not a valid boolean", nameof(value));
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => Convert(value, targetType, parameter, culture);
    }

    public class IsNotNullOrEmptyConverter : ValueConverterExtension, IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) =>
            value is string s ? !string.IsNullOrWhiteSpace(s) : value != null;
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => throw new NotImplementedException();
    }
}

namespace Xamarin.CommunityToolkit.Behaviors
{
    public class EventToCommandBehavior : Behavior<VisualElement>
    {
        public static readonly BindableProperty EventNameProperty = BindableProperty.Create(nameof(EventName), typeof(string), typeof(EventToCommandBehavior));
        public static readonly BindableProperty CommandProperty = BindableProperty.Create(nameof(Command), typeof(ICommand), typeof(EventToCommandBehavior));
        public static readonly BindableProperty CommandParameterProperty = BindableProperty.Create(nameof(CommandParameter), typeof(object), typeof(EventToCommandBehavior));
        public static readonly BindableProperty EventArgsConverterProperty = BindableProperty.Create(nameof(EventArgsConverter), typeof(IValueConverter), typeof(EventToCommandBehavior));

        VisualElement _element;
        Delegate _handler;
        EventInfo _event;

        public string EventName { get => (string)GetValue(EventNameProperty); set => SetValue(EventNameProperty, value); }
        public ICommand Command { get => (ICommand)GetValue(CommandProperty); set => SetValue(CommandProperty, value); }
        public object CommandParameter { get => GetValue(CommandParameterProperty); set => SetValue(CommandParameterProperty, value); }
        public IValueConverter EventArgsConverter { get => (IValueConverter)GetValue(EventArgsConverterProperty); set => SetValue(EventArgsConverterProperty, value); }

        protected override void OnAttachedTo(VisualElement bindable)
        {
            base.OnAttachedTo(bindable);
            _element = bindable;
            BindingContext = bindable.BindingContext;
            bindable.BindingContextChanged += OnElementBindingContextChanged;
            _event = bindable.GetType().GetRuntimeEvent(EventName) ?? throw new ArgumentException($"{nameof(EventToCommandBehavior)}: Couldn't resolve the event.", nameof(EventName));
            var method = typeof(EventToCommandBehavior).GetTypeInfo().GetDeclaredMethod(nameof(OnTriggerHandled));
            _handler = method.CreateDelegate(_event.EventHandlerType, this);
            _event.AddEventHandler(bindable, _handler);
        }

        protected override void OnDetachingFrom(VisualElement bindable)
        {
            _event?.RemoveEventHandler(bindable, _handler);
            bindable.BindingContextChanged -= OnElementBindingContextChanged;
            _element = null;
            base.OnDetachingFrom(bindable);
        }

        void OnElementBindingContextChanged(object sender, EventArgs e) => BindingContext = _element?.BindingContext;

        void OnTriggerHandled(object sender = null, object eventArgs = null)
        {
            var parameter = CommandParameter ?? EventArgsConverter?.Convert(eventArgs, typeof(object), null, null);
            if (Command?.CanExecute(parameter) ?? false) Command.Execute(parameter);
        }
    }

    /// <summary>Formats an Entry's text to the Mask; each UnMaskedCharacter is a place for one typed character.</summary>
    public class MaskedBehavior : Behavior<Entry>
    {
        public static readonly BindableProperty MaskProperty = BindableProperty.Create(nameof(Mask), typeof(string), typeof(MaskedBehavior));
        public static readonly BindableProperty UnMaskedCharacterProperty = BindableProperty.Create(nameof(UnMaskedCharacter), typeof(char), typeof(MaskedBehavior), 'X');

        public string Mask { get => (string)GetValue(MaskProperty); set => SetValue(MaskProperty, value); }
        public char UnMaskedCharacter { get => (char)GetValue(UnMaskedCharacterProperty); set => SetValue(UnMaskedCharacterProperty, value); }

        protected override void OnAttachedTo(Entry bindable) { base.OnAttachedTo(bindable); bindable.TextChanged += OnTextChanged; }
        protected override void OnDetachingFrom(Entry bindable) { bindable.TextChanged -= OnTextChanged; base.OnDetachingFrom(bindable); }

        void OnTextChanged(object sender, TextChangedEventArgs e)
        {
            var entry = (Entry)sender;
            if (string.IsNullOrEmpty(Mask) || string.IsNullOrEmpty(e.NewTextValue)) return;
            var typed = new System.Text.StringBuilder();
            foreach (var c in e.NewTextValue) if (Mask.IndexOf(c) < 0 || c == UnMaskedCharacter) typed.Append(c);
            var result = new System.Text.StringBuilder();
            int i = 0;
            foreach (var m in Mask)
            {
                if (i >= typed.Length) break;
                result.Append(m == UnMaskedCharacter ? typed[i++] : m);
            }
            if (entry.Text != result.ToString()) entry.Text = result.ToString();
        }
    }
}

namespace Xamarin.CommunityToolkit.ObjectModel
{
    public interface IAsyncCommand : ICommand
    {
        Task ExecuteAsync();
        void RaiseCanExecuteChanged();
    }

    public interface IAsyncCommand<T> : ICommand
    {
        Task ExecuteAsync(T parameter);
        void RaiseCanExecuteChanged();
    }

    public class AsyncCommand<T> : IAsyncCommand<T>
    {
        readonly Func<T, Task> _execute;
        readonly Func<object, bool> _canExecute;
        readonly Action<Exception> _onException;
        readonly bool _continueOnCapturedContext;

        /// <summary>
        /// allowsMultipleExecutions is ignored here, so CanExecute stays true while a run is in
        /// progress; with false, the toolkit's command reports it cannot execute until the running
        /// task ends.
        /// </summary>
        public AsyncCommand(Func<T, Task> execute, Func<object, bool> canExecute = null, Action<Exception> onException = null, bool continueOnCapturedContext = false, bool allowsMultipleExecutions = true)
        {
            _execute = execute ?? throw new ArgumentNullException(nameof(execute));
            _canExecute = canExecute;
            _onException = onException;
            _continueOnCapturedContext = continueOnCapturedContext;
        }

        public event EventHandler CanExecuteChanged;
        public bool CanExecute(object parameter) => _canExecute?.Invoke(parameter) ?? true;
        public Task ExecuteAsync(T parameter) => _execute(parameter);
        public void RaiseCanExecuteChanged() => CanExecuteChanged?.Invoke(this, EventArgs.Empty);

        public async void Execute(object parameter)
        {
            // A parameter that is not a T runs the command with default(T) in this stub, unlike
            // the toolkit, which throws InvalidCommandParameterException for a parameter of the
            // wrong type.
            try { await ExecuteAsync(parameter is T t ? t : default(T)).ConfigureAwait(_continueOnCapturedContext); }
            catch (Exception ex) when (_onException != null) { _onException(ex); }
        }
    }

    public class AsyncCommand : IAsyncCommand
    {
        readonly Func<Task> _execute;
        readonly Func<object, bool> _canExecute;
        readonly Action<Exception> _onException;
        readonly bool _continueOnCapturedContext;

        /// <summary>
        /// As with the generic command, allowsMultipleExecutions has no effect in this stub.
        /// </summary>
        public AsyncCommand(Func<Task> execute, Func<object, bool> canExecute = null, Action<Exception> onException = null, bool continueOnCapturedContext = false, bool allowsMultipleExecutions = true)
        {
            _execute = execute ?? throw new ArgumentNullException(nameof(execute));
            _canExecute = canExecute;
            _onException = onException;
            _continueOnCapturedContext = continueOnCapturedContext;
        }

        public event EventHandler CanExecuteChanged;
        public bool CanExecute(object parameter) => _canExecute?.Invoke(parameter) ?? true;
        public Task ExecuteAsync() => _execute();
        public void RaiseCanExecuteChanged() => CanExecuteChanged?.Invoke(this, EventArgs.Empty);

        public async void Execute(object parameter)
        {
            try { await ExecuteAsync().ConfigureAwait(_continueOnCapturedContext); }
            catch (Exception ex) when (_onException != null) { _onException(ex); }
        }
    }
}
