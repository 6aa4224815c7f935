/*
 * Lays out routed pages inside a MudBlazor shell. The theme, dialog and snackbar providers come
 * first, then a layout holding an app bar with a menu button, a side drawer with a title and three
 * navigation links, and a main area that renders the page Body. Two fields hold the state: whether
 * the drawer is open and whether dark mode is on. Both are fed back from the child components
 * through change callbacks, so each field and its component stay in step. After the first render,
 * the theme provider captured during rendering is asked for the system colour preference, and the
 * layout re-renders with it.
 */
using System.Threading.Tasks;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Routing;
using Microsoft.AspNetCore.Components.Web;
using MudBlazor;

namespace belnetor.MdeNext.Server.Shared
{
    public class MainLayout : LayoutComponentBase
    {
        /// <summary>
        /// SVG path markup used as icons: MenuIcon for the app-bar button, and ListIcon for each
        /// navigation link.
        /// </summary>
        private const string MenuIcon = "<path d=\"M0 0h24v24H0z\" fill=\"none\"/><path d=\"M3 18h18v-2H3v2zm0-5h18v-2H3v2zm0-7v2h18V6H3z\"/>";
        private const string ListIcon = "<path d=\"M0 0h24v24H0z\" fill=\"none\"/><path d=\"M3 13h2v-2H3v2zm0 4h2v-2H3v2zm0-8h2V7H3v2zm4 4h14v-2H7v2zm0 4h14v-2H7v2zM7 7v2h14V7H7z\"/>";

        /// <summary>
        /// _drawerOpen starts false, so the drawer is closed on the first render. _isDarkMode
        /// starts false until OnAfterRenderAsync replaces it with the system preference.
        /// </summary>
        private bool _drawerOpen, _isDarkMode;
        /// <summary>
        /// Set by the reference capture in BuildRenderTree, so it is null until the first render
        /// has built the theme provider. Only OnAfterRenderAsync reads it.
        /// </summary>
        private MudThemeProvider? _mudThemeProvider = default!;

        protected override void BuildRenderTree(RenderTreeBuilder builder)
        {
            builder.OpenComponent<MudThemeProvider>(0);
            builder.AddAttribute(1, "IsDarkMode", _isDarkMode);
            // Two-way binding: when the theme provider reports a changed dark-mode value, the
            // field takes it, so the next render passes the same value back as IsDarkMode.
            builder.AddAttribute(2, "IsDarkModeChanged", EventCallback.Factory.Create<bool>(this, value => { _isDarkMode = value; }));
            builder.AddComponentReferenceCapture(3, value => _mudThemeProvider = (MudThemeProvider)value);
            builder.CloseComponent();
            builder.AddMarkupContent(4, "\r\n\r\n");
            builder.OpenComponent<MudDialogProvider>(5);
            builder.CloseComponent();
            builder.AddMarkupContent(6, "\r\n");
            builder.OpenComponent<MudSnackbarProvider>(7);
            builder.CloseComponent();
            builder.AddMarkupContent(8, "\r\n\r\n");
            builder.OpenComponent<MudLayout>(9);
            builder.AddAttribute(10, "ChildContent", new RenderFragment(layoutBuilder =>
            {
                layoutBuilder.OpenComponent<MudAppBar>(11);
                layoutBuilder.AddAttribute(12, "Elevation", 0);
                layoutBuilder.AddAttribute(13, "ChildContent", new RenderFragment(appBarBuilder =>
                {
                    appBarBuilder.OpenComponent<MudIconButton>(14);
                    appBarBuilder.AddAttribute(15, "Icon", MenuIcon);
                    appBarBuilder.AddAttribute(16, "Color", Color.Inherit);
                    appBarBuilder.AddAttribute(17, "Edge", Edge.Start);
                    // The callback is created with this component as receiver, so after
                    // DrawerToggle runs the layout re-renders and the flipped _drawerOpen reaches
                    // the drawer's Open parameter.
                    appBarBuilder.AddAttribute(18, "OnClick", EventCallback.Factory.Create<MouseEventArgs>(this, _ => DrawerToggle()));
                    appBarBuilder.CloseComponent();
                    appBarBuilder.AddMarkupContent(19, "\r\n        ");
                    appBarBuilder.OpenComponent<MudSpacer>(20);
                    appBarBuilder.CloseComponent();
                }));
                layoutBuilder.CloseComponent();
                layoutBuilder.AddMarkupContent(21, "\r\n\r\n    ");
                layoutBuilder.OpenComponent<MudDrawer>(22);
                layoutBuilder.AddAttribute(23, "Elevation", 1);
                layoutBuilder.AddAttribute(24, "Anchor", Anchor.Start);
                layoutBuilder.AddAttribute(25, "Open", _drawerOpen);
                // Keeps _drawerOpen in step when the drawer changes its own open state. Without it
                // the field would go stale, and the next menu click would toggle from the wrong
                // value.
                layoutBuilder.AddAttribute(26, "OpenChanged", EventCallback.Factory.Create<bool>(this, value => { _drawerOpen = value; }));
                layoutBuilder.AddAttribute(27, "ChildContent", new RenderFragment(drawerBuilder =>
                {
                    drawerBuilder.OpenComponent<MudDrawerHeader>(28);
                    drawerBuilder.AddAttribute(29, "ChildContent", new RenderFragment(headerBuilder =>
                    {
                        headerBuilder.OpenComponent<MudText>(30);
                        headerBuilder.AddAttribute(31, "Typo", Typo.h6);
                        headerBuilder.AddAttribute(32, "ChildContent", new RenderFragment(textBuilder =>
                        {
                            textBuilder.AddContent(33, "Contoso Application Server");
                        }));
                        headerBuilder.CloseComponent();
                    }));
                    drawerBuilder.CloseComponent();
                    drawerBuilder.AddMarkupContent(34, "\r\n        ");
                    drawerBuilder.OpenComponent<MudNavMenu>(35);
                    drawerBuilder.AddAttribute(36, "Style", "height:100%;");
                    drawerBuilder.AddAttribute(37, "Class", "d-flex flex-column");
                    drawerBuilder.AddAttribute(38, "ChildContent", new RenderFragment(menuBuilder =>
                    {
                        menuBuilder.OpenComponent<MudNavLink>(39);
                        menuBuilder.AddAttribute(40, "Href", "");
                        // All matches only the exact base address, so this link is not highlighted
                        // on every page. The Prefix links below also match sub-paths; for example,
                        // both connections and connections/x highlight Verbindungen.
                        menuBuilder.AddAttribute(41, "Match", NavLinkMatch.All);
                        menuBuilder.AddAttribute(42, "Icon", ListIcon);
                        menuBuilder.AddAttribute(43, "ChildContent", new RenderFragment(linkBuilder =>
                        {
                            linkBuilder.AddContent(44, "Globale Verbindung");
                        }));
                        menuBuilder.CloseComponent();
                        menuBuilder.AddMarkupContent(45, "\r\n            ");
                        menuBuilder.OpenComponent<MudNavLink>(46);
                        menuBuilder.AddAttribute(47, "Href", "connections");
                        menuBuilder.AddAttribute(48, "Match", NavLinkMatch.Prefix);
                        menuBuilder.AddAttribute(49, "Icon", ListIcon);
                        menuBuilder.AddAttribute(50, "ChildContent", new RenderFragment(linkBuilder =>
                        {
                            linkBuilder.AddContent(51, "Verbindungen");
                        }));
                        menuBuilder.CloseComponent();
                        menuBuilder.AddMarkupContent(52, "\r\n            ");
                        menuBuilder.OpenComponent<MudNavLink>(53);
                        menuBuilder.AddAttribute(54, "Href", "mde_freigabe");
                        menuBuilder.AddAttribute(55, "Match", NavLinkMatch.Prefix);
                        menuBuilder.AddAttribute(56, "Icon", ListIcon);
                        menuBuilder.AddAttribute(57, "ChildContent", new RenderFragment(linkBuilder =>
                        {
                            linkBuilder.AddContent(58, "Mde-Freigabe");
                        }));
                        menuBuilder.CloseComponent();
                    }));
                    drawerBuilder.CloseComponent();
                }));
                layoutBuilder.CloseComponent();
                layoutBuilder.AddMarkupContent(59, "\r\n    ");
                layoutBuilder.OpenComponent<MudMainContent>(60);
                layoutBuilder.AddAttribute(61, "Style", "height: 100%");
                layoutBuilder.AddAttribute(62, "ChildContent", new RenderFragment(contentBuilder =>
                {
                    contentBuilder.OpenElement(63, "div");
                    contentBuilder.AddAttribute(64, "Style", "height: 100%");
                    // Body is the routed page handed to this layout. The div's full height lets
                    // that page stretch to fill the content area.
                    contentBuilder.AddContent(65, Body);
                    contentBuilder.CloseElement();
                }));
                layoutBuilder.CloseComponent();
            }));
            builder.CloseComponent();
        }

        private void DrawerToggle()
        {
            _drawerOpen = !_drawerOpen;
        }

        /// <summary>
        /// Runs only once, on the first render, because the theme provider reference does not exist
        /// before it. A state change made here is not rendered on its own, so StateHasChanged is
        /// required for the system preference to take effect.
        /// </summary>
        protected override async Task OnAfterRenderAsync(bool firstRender)
        {
            if (firstRender)
            {
                _isDarkMode = await _mudThemeProvider!.GetSystemPreference();
                StateHasChanged();
            }
        }
    }
}
