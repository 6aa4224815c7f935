// Stand-in for Rg.Plugins.Popup (popup pages over the current page; not served by NuGet here).
// No renderer: a pushed popup joins PopupNavigation.Instance.PopupStack, gets the application as
// parent (so its resources resolve) and its Appearing/Disappearing calls, as on a device.
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Rg.Plugins.Popup.Contracts;
using Rg.Plugins.Popup.Pages;
using Xamarin.Forms;

namespace Rg.Plugins.Popup
{
    public static class Popup
    {
        /// <summary>
        /// This does nothing, while the library's Init sets up its platform renderer; the popup
        /// stack here works without one.
        /// </summary>
        public static void Init() { }
    }
}

namespace Rg.Plugins.Popup.Pages
{
    public class PopupPage : ContentPage
    {
        public static readonly BindableProperty CloseWhenBackgroundIsClickedProperty =
            BindableProperty.Create(nameof(CloseWhenBackgroundIsClicked), typeof(bool), typeof(PopupPage), true);
        public static readonly BindableProperty HasSystemPaddingProperty =
            BindableProperty.Create(nameof(HasSystemPadding), typeof(bool), typeof(PopupPage), true);
        public static readonly BindableProperty IsAnimationEnabledProperty =
            BindableProperty.Create(nameof(IsAnimationEnabled), typeof(bool), typeof(PopupPage), true);

        public bool CloseWhenBackgroundIsClicked { get => (bool)GetValue(CloseWhenBackgroundIsClickedProperty); set => SetValue(CloseWhenBackgroundIsClickedProperty, value); }
        public bool HasSystemPadding { get => (bool)GetValue(HasSystemPaddingProperty); set => SetValue(HasSystemPaddingProperty, value); }
        public bool IsAnimationEnabled { get => (bool)GetValue(IsAnimationEnabledProperty); set => SetValue(IsAnimationEnabledProperty, value); }

        public event EventHandler BackgroundClicked;

        /// <summary>What a tap outside the popup does: closes it when CloseWhenBackgroundIsClicked.</summary>
        public async Task SendBackgroundClick()
        {
            BackgroundClicked?.Invoke(this, EventArgs.Empty);
            if (!OnBackgroundClicked() && CloseWhenBackgroundIsClicked)
                await Services.PopupNavigation.Instance.RemovePageAsync(this);
        }

        protected virtual bool OnBackgroundClicked() => false;
        protected virtual void OnAppearingAnimationBegin() { }
        protected virtual void OnAppearingAnimationEnd() { }
        protected virtual void OnDisappearingAnimationBegin() { }
        protected virtual void OnDisappearingAnimationEnd() { }

        internal void Show() { OnAppearingAnimationBegin(); ((IPageController)this).SendAppearing(); OnAppearingAnimationEnd(); }
        internal void Hide() { OnDisappearingAnimationBegin(); ((IPageController)this).SendDisappearing(); OnDisappearingAnimationEnd(); }
    }
}

namespace Rg.Plugins.Popup.Events
{
    public class PopupNavigationEventArgs : EventArgs
    {
        public PopupNavigationEventArgs(PopupPage page, bool isAnimated) { Page = page; IsAnimated = isAnimated; }
        public PopupPage Page { get; }
        public bool IsAnimated { get; }
    }
}

namespace Rg.Plugins.Popup.Exceptions
{
    public class RGPageInvalidException : Exception
    {
        public RGPageInvalidException(string message) : base(message) { }
    }
}

namespace Rg.Plugins.Popup.Contracts
{
    using Rg.Plugins.Popup.Events;

    public interface IPopupNavigation
    {
        event EventHandler<PopupNavigationEventArgs> Pushing;
        event EventHandler<PopupNavigationEventArgs> Pushed;
        event EventHandler<PopupNavigationEventArgs> Popping;
        event EventHandler<PopupNavigationEventArgs> Popped;
        IReadOnlyList<PopupPage> PopupStack { get; }
        Task PushAsync(PopupPage page, bool animate = true);
        Task PopAsync(bool animate = true);
        Task PopAllAsync(bool animate = true);
        Task RemovePageAsync(PopupPage page, bool animate = true);
    }
}

namespace Rg.Plugins.Popup.Services
{
    using Rg.Plugins.Popup.Events;
    using Rg.Plugins.Popup.Exceptions;

    public class PopupNavigation : IPopupNavigation
    {
        static readonly Lazy<IPopupNavigation> _instance = new Lazy<IPopupNavigation>(() => new PopupNavigation());
        public static IPopupNavigation Instance => _instance.Value;

        readonly List<PopupPage> _stack = new List<PopupPage>();
        readonly object _lock = new object();

        public event EventHandler<PopupNavigationEventArgs> Pushing;
        public event EventHandler<PopupNavigationEventArgs> Pushed;
        public event EventHandler<PopupNavigationEventArgs> Popping;
        public event EventHandler<PopupNavigationEventArgs> Popped;

        public IReadOnlyList<PopupPage> PopupStack { get { lock (_lock) return _stack.ToArray(); } }

        public Task PushAsync(PopupPage page, bool animate = true)
        {
            lock (_lock)
            {
                if (_stack.Contains(page)) throw new RGPageInvalidException("The page has been pushed already. Pop or remove the page before to push it again");
                _stack.Add(page);
            }
            Pushing?.Invoke(this, new PopupNavigationEventArgs(page, animate));
            page.Parent = Application.Current;
            page.Show();
            Pushed?.Invoke(this, new PopupNavigationEventArgs(page, animate));
            // Appearing and Disappearing have already run and the task is complete; animate
            // reaches only the event arguments, and no animation runs, unlike the library, which
            // animates the popup in and out.
            return Task.CompletedTask;
        }

        public Task PopAsync(bool animate = true)
        {
            PopupPage top;
            lock (_lock)
            {
                if (_stack.Count == 0) throw new RGPageInvalidException("PopupStack is empty");
                top = _stack[_stack.Count - 1];
            }
            return RemovePageAsync(top, animate);
        }

        public async Task PopAllAsync(bool animate = true)
        {
            if (PopupStack.Count == 0) throw new RGPageInvalidException("PopupStack is empty");
            foreach (var page in PopupStack) await RemovePageAsync(page, animate);
        }

        public Task RemovePageAsync(PopupPage page, bool animate = true)
        {
            if (page == null) throw new RGPageInvalidException("Page can not be null");
            lock (_lock)
            {
                if (!_stack.Contains(page)) throw new RGPageInvalidException("The page has not been pushed yet or has been removed already");
                _stack.Remove(page);
            }
            Popping?.Invoke(this, new PopupNavigationEventArgs(page, animate));
            page.Hide();
            page.Parent = null;
            Popped?.Invoke(this, new PopupNavigationEventArgs(page, animate));
            return Task.CompletedTask;
        }
    }
}

namespace Rg.Plugins.Popup.Extensions
{
    using Rg.Plugins.Popup.Services;

    public static class NavigationExtension
    {
        public static Task PushPopupAsync(this INavigation sender, PopupPage page, bool animate = true) => PopupNavigation.Instance.PushAsync(page, animate);
        public static Task PopPopupAsync(this INavigation sender, bool animate = true) => PopupNavigation.Instance.PopAsync(animate);
        public static Task PopAllPopupAsync(this INavigation sender, bool animate = true) => PopupNavigation.Instance.PopAllAsync(animate);
        public static Task RemovePopupPageAsync(this INavigation sender, PopupPage page, bool animate = true) => PopupNavigation.Instance.RemovePageAsync(page, animate);
    }
}
