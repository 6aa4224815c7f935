using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using System.Windows.Input;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Controls;

public partial class IconedEntry : ContentView
{
#if OTHER_VERSION // repeat of the members of IconedEntry.xaml.cs (this piece adds KeyboardProperty)
    public static readonly BindableProperty AutoSubmitProperty = BindableProperty.Create(
        propertyName: nameof(AutoSubmit),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        defaultValue: false,
        defaultBindingMode: BindingMode.TwoWay);

    /// <summary>
    /// Changes go through HandleBindingPropertyChangedDelegate. The TwoWay default lets edits typed
    /// into the field flow back to the bound source without setting Mode in XAML.
    /// </summary>
    public static readonly BindableProperty TextProperty = BindableProperty.Create(
        propertyName: nameof(Text),
        returnType: typeof(string),
        declaringType: typeof(IconedEntry),
        defaultValue: String.Empty,
        defaultBindingMode: BindingMode.TwoWay,
        propertyChanged: HandleBindingPropertyChangedDelegate);

    public static readonly BindableProperty ValueProperty = BindableProperty.Create(
        propertyName: nameof(Value),
        returnType: typeof(string),
        declaringType: typeof(IconedEntry),
        defaultValue: String.Empty,
        defaultBindingMode: BindingMode.TwoWay);

    /// <summary>
    /// TwoWay, so a value written by the control reaches the bound source without extra setup.
    /// </summary>
    public static readonly BindableProperty TextChangedNewValueProperty = BindableProperty.Create(
        propertyName: nameof(TextChangedNewValue),
        returnType: typeof(string),
        declaringType: typeof(IconedEntry),
        defaultValue: String.Empty,
        defaultBindingMode: BindingMode.TwoWay);

    public static readonly BindableProperty TitleProperty = BindableProperty.Create(
        propertyName: nameof(Title),
        returnType: typeof(string),
        declaringType: typeof(IconedEntry),
        defaultValue: String.Empty,
        defaultBindingMode: BindingMode.TwoWay);

    public static readonly BindableProperty IsPasswordProperty = BindableProperty.Create(
        propertyName: nameof(IsPassword),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        defaultValue: false,
        defaultBindingMode: BindingMode.OneWay);

#endif
    /// <summary>
    /// A null Keyboard is coerced to Keyboard.Default, so the property never holds null even when a
    /// binding supplies one.
    /// </summary>
    public static readonly BindableProperty KeyboardProperty = BindableProperty.Create(
        propertyName: nameof(Keyboard),
        returnType: typeof(Keyboard),
        declaringType: typeof(IconedEntry),
        defaultValue: Keyboard.Default,
        defaultBindingMode: BindingMode.OneWay, coerceValue: (o, v) => v != null ? (Keyboard)v : Keyboard.Default);

#if OTHER_VERSION // repeat of the members of IconedEntry.xaml.cs (this piece adds KeyboardProperty)
    public static readonly BindableProperty LeftIconCodeProperty = BindableProperty.Create(
        propertyName: nameof(LeftIconCode),
        returnType: typeof(string),
        declaringType: typeof(IconedEntry),
        defaultValue: String.Empty,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty LeftIconRotationProperty = BindableProperty.Create(
        propertyName: nameof(LeftIconRotation),
        returnType: typeof(double),
        declaringType: typeof(IconedEntry),
        defaultValue: 0.0,
        defaultBindingMode: BindingMode.OneWay);

    /// <summary>
    /// The left icon is visible by default, while the right icon and the badge start hidden and
    /// must be switched on.
    /// </summary>
    public static readonly BindableProperty LeftIconVisibleProperty = BindableProperty.Create(
        propertyName: nameof(LeftIconVisible),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        defaultValue: true,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty RightIconCodeProperty = BindableProperty.Create(
        propertyName: nameof(RightIconCode),
        returnType: typeof(string),
        declaringType: typeof(IconedEntry),
        defaultValue: String.Empty,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty RightIconRotationProperty = BindableProperty.Create(
        propertyName: nameof(RightIconRotation),
        returnType: typeof(double),
        declaringType: typeof(IconedEntry),
        defaultValue: 0.0,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty RightIconVisibleProperty = BindableProperty.Create(
        propertyName: nameof(RightIconVisible),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        defaultValue: false,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty ReturnTypeProperty = BindableProperty.Create(
        propertyName: nameof(ReturnType),
        returnType: typeof(ReturnType),
        declaringType: typeof(IconedEntry),
        defaultValue: ReturnType.Default,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty RightBadgeTitleProperty = BindableProperty.Create(
        propertyName: nameof(RightBadgeTitle),
        returnType: typeof(string),
        declaringType: typeof(IconedEntry),
        defaultValue: String.Empty,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty RightBadgeTextProperty = BindableProperty.Create(
        propertyName: nameof(RightBadgeText),
        returnType: typeof(string),
        declaringType: typeof(IconedEntry),
        defaultValue: string.Empty,
        defaultBindingMode: BindingMode.TwoWay);

    public static readonly BindableProperty RightBadgeColorProperty = BindableProperty.Create(
        propertyName: nameof(RightBadgeColor),
        returnType: typeof(Color),
        declaringType: typeof(IconedEntry),
        defaultValue: Color.Transparent,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty RightBadgeVisibleProperty = BindableProperty.Create(
        propertyName: nameof(RightBadgeVisible),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        defaultValue: false,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty HasFrameProperty = BindableProperty.Create(
        propertyName: nameof(HasFrame),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        defaultValue: false,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty MainFrameBorderColorProperty = BindableProperty.Create(
        propertyName: nameof(MainFrameBorderColor),
        returnType: typeof(Color),
        declaringType: typeof(IconedEntry),
        defaultValue: Color.Transparent,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty SubFrameBorderColorProperty = BindableProperty.Create(
        propertyName: nameof(SubFrameBorderColor),
        returnType: typeof(Color),
        declaringType: typeof(IconedEntry),
        defaultValue: Color.Transparent,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty FrameBackgroundColorProperty = BindableProperty.Create(
        propertyName: nameof(FrameBackgroundColor),
        returnType: typeof(Color),
        declaringType: typeof(IconedEntry),
        defaultValue: Color.Transparent,
        defaultBindingMode: BindingMode.OneWay);

    public static readonly BindableProperty ActiveBorderColorProperty = BindableProperty.Create(
        propertyName: nameof(ActiveBorderColor),
        returnType: typeof(Color),
        declaringType: typeof(IconedEntry),
        defaultValue: Color.Transparent,
        defaultBindingMode: BindingMode.OneWay);

    /// <summary>
    /// The only colour that does not default to transparent, so an error border shows even when no
    /// colour is configured.
    /// </summary>
    public static readonly BindableProperty ErrorBorderColorProperty = BindableProperty.Create(
        propertyName: nameof(ErrorBorderColor),
        returnType: typeof(Color),
        declaringType: typeof(IconedEntry),
        defaultValue: Color.Red,
        defaultBindingMode: BindingMode.OneWay);
    
    public static readonly BindableProperty RightIconTappedCommandProperty = BindableProperty.Create(
        propertyName: nameof(RightIconTappedCommand),
        returnType: typeof(ICommand),
        declaringType: typeof(IconedEntry),
        defaultValue: null,
        defaultBindingMode: BindingMode.OneWay);
        
    /// <summary>
    /// Nullable with no default command. Submits are then no-ops because of the null-conditional
    /// Execute.
    /// </summary>
    public static readonly BindableProperty SubmitCommandProperty = BindableProperty.Create(
        propertyName: nameof(SubmitCommand),
        returnType: typeof(ICommand),
        declaringType: typeof(IconedEntry),
        defaultValue: null,
        defaultBindingMode: BindingMode.OneWay);
    public static readonly BindableProperty UnfocusedCommandProperty = BindableProperty.Create(
        propertyName: nameof(UnfocusedCommand),
        returnType: typeof(ICommand),
        declaringType: typeof(IconedEntry),
        defaultValue: null,
        defaultBindingMode: BindingMode.OneWay);
    
    public static readonly BindableProperty TextChangedCommandProperty = BindableProperty.Create(
        propertyName: nameof(TextChangedCommand),
        returnType: typeof(ICommand),
        declaringType: typeof(IconedEntry),
        defaultValue: null,
        defaultBindingMode: BindingMode.OneWay);

    /// <summary>
    /// Changes run OnIsReadonlyChanged. TwoWay is the default, so the control can also push the
    /// value back to the binding.
    /// </summary>
    public static readonly BindableProperty IsReadonlyProperty = BindableProperty.Create(
        propertyName: nameof(IsReadonly),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        defaultValue: false,
        defaultBindingMode: BindingMode.TwoWay, 
        propertyChanged: OnIsReadonlyChanged);

    /// <summary>
    /// Kept separate from IsReadonly, with its own change handler, OnIsReadonlyEntryChanged.
    /// </summary>
    public static readonly BindableProperty IsReadonlyEntryProperty = BindableProperty.Create(
        propertyName: nameof(IsReadonlyEntry),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        defaultValue: false,
        defaultBindingMode: BindingMode.TwoWay,
        propertyChanged: OnIsReadonlyEntryChanged);

    /// <summary>
    /// OnHasErrorChanged runs on every change, so the error display follows the bound value in both
    /// directions.
    /// </summary>
    public static readonly BindableProperty HasErrorProperty = BindableProperty.Create(
        propertyName: nameof(HasError),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        defaultValue: false,
        defaultBindingMode: BindingMode.TwoWay,
        propertyChanged: OnHasErrorChanged);

    public static readonly BindableProperty ErrorMessageProperty = BindableProperty.Create(
        propertyName: nameof(ErrorMessage),
        returnType: typeof(string),
        declaringType: typeof(IconedEntry),
        propertyChanged: null,
        defaultBindingMode: BindingMode.TwoWay,
        defaultValue: null);

    public static readonly BindableProperty IsRequiredProperty = BindableProperty.Create(
        propertyName: nameof(IsRequired),
        returnType: typeof(bool),
        declaringType: typeof(IconedEntry),
        propertyChanged: null,
        defaultBindingMode: BindingMode.TwoWay,
        defaultValue: null);

    /// <summary>
    /// Every Mask change runs HandleBindingMaskPropertyChangedDelegate, including a change back to
    /// the empty default.
    /// </summary>
    public static readonly BindableProperty MaskProperty =
        BindableProperty.Create(
            propertyName: nameof(Mask),
            returnType: typeof(string),
            declaringType: typeof(IconedEntry),
            defaultValue: string.Empty,
            defaultBindingMode: BindingMode.TwoWay,
            propertyChanged: HandleBindingMaskPropertyChangedDelegate);

        public static readonly BindableProperty IsNummericProperty =
            BindableProperty.Create(
                propertyName: nameof(IsNummeric),
                returnType: typeof(bool),
                declaringType: typeof(IconedEntry),
                defaultValue: false,
                defaultBindingMode: BindingMode.TwoWay);

    /// <summary>
    /// Runs SubmitCommand with at most one execution in progress. On UWP every call restarts a 200
    /// ms wait; on other platforms the command runs at once. Being async void, callers cannot await
    /// it, and on UWP it returns to the caller before the command has run.
    /// </summary>
    private async void ksu()
    {
        // hack because uwp mdeentry gets left and right entrys invoked on lost focus.
        if (Device.RuntimePlatform == "UWP")
        {
            // Cancels a submit still waiting out its delay, so several triggers arriving within
            // 200 ms of each other collapse into the last one and SubmitCommand runs once for the
            // whole burst.
            _submitWrapperCts?.Cancel();
            // A new source for each call, so cancelling the earlier wait cannot cancel this one.
            _submitWrapperCts = new CancellationTokenSource();
            var token = _submitWrapperCts.Token;

            try
            {
                // If a newer call cancels this wait, it throws TaskCanceledException, which is
                // caught below without running the command. Only a trigger left alone for the full
                // 200 ms reaches Execute.
                await Task.Delay(200, token);
                // Re-entry guard: if a submit is still executing, for example because the command
                // itself caused another submit, this one is dropped rather than queued.
                if (_insubmit) return;
                _insubmit = true;

                try
                {
                    SubmitCommand?.Execute(null);
                }
                finally
                {
                    // Cleared in finally so a command that throws cannot leave the flag set and
                    // block every later submit.
                    _insubmit = false;
                }
            }
            catch (TaskCanceledException)
            {
            }
            catch (Exception)
            {
                // Reached for any failure other than cancellation. Resetting the flag keeps later
                // submits possible. The exception is not rethrown, so it never escapes this async
                // void method.
                _insubmit = false;
            }
        }
        else
        {
            // The same re-entry guard without the delay. The check and the set run on the
            // calling thread with no lock, so this covers re-entrant calls on that thread.
            if (_insubmit) return;

            try
            {
                _insubmit = true;
                SubmitCommand?.Execute(null);
            }
            finally
            {
                // Runs only for the call that set the flag, and clears it for later calls.
                _insubmit = false;
            }
        }
    }
#endif
}
