/*
 * Builds the application's root render tree: a Router that scans this assembly for routable
 * components. When a route matches, the Found fragment passes its RouteData to a RouteView with
 * MainLayout as the default layout. When none matches, the NotFound fragment renders
 * NotFoundComponent inside an ErrorBoundary, then sets the page title and shows an alert paragraph
 * wrapped in MainLayout through a LayoutView.
 */
using System;
using System.Reflection;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Routing;
using Microsoft.AspNetCore.Components.Web;
using belnetor.MdeNext.Server.Components;
using belnetor.MdeNext.Server.Shared;

namespace belnetor.MdeNext.Server
{
    public class App : ComponentBase
    {
        protected override void BuildRenderTree(RenderTreeBuilder builder)
        {
            // Found is a template: the Router calls it with the matched RouteData, and the
            // returned fragment renders that page. Its sequence numbers 3 to 5 continue the outer
            // numbering and must stay constant for the renderer's diffing.
            RenderFragment<Microsoft.AspNetCore.Components.RouteData> found = routeData => foundBuilder =>
            {
                foundBuilder.OpenComponent<RouteView>(3);
                foundBuilder.AddAttribute(4, "RouteData", routeData);
                foundBuilder.AddAttribute(5, "DefaultLayout", typeof(MainLayout));
                foundBuilder.CloseComponent();
            };

            // NotFoundComponent throws on initialization, so it renders inside an ErrorBoundary that
            // shows nothing in its place, and the title and the alert markup that follow it still render.
            RenderFragment notFound = notFoundBuilder =>
            {
                notFoundBuilder.OpenComponent<ErrorBoundary>(17);
                notFoundBuilder.AddAttribute(18, "ChildContent", new RenderFragment(boundaryBuilder =>
                {
                    boundaryBuilder.OpenComponent<NotFoundComponent>(7);
                    boundaryBuilder.CloseComponent();
                }));
                // An empty ErrorContent template means the caught exception produces no output at
                // all, instead of ErrorBoundary's default error display.
                notFoundBuilder.AddAttribute(19, "ErrorContent", new RenderFragment<Exception>(error => errorBuilder => { }));
                notFoundBuilder.CloseComponent();
                notFoundBuilder.AddMarkupContent(8, "\r\n        ");
                notFoundBuilder.OpenComponent<PageTitle>(9);
                notFoundBuilder.AddAttribute(10, "ChildContent", new RenderFragment(titleBuilder =>
                {
                    titleBuilder.AddContent(11, "Not found");
                }));
                notFoundBuilder.CloseComponent();
                notFoundBuilder.AddMarkupContent(12, "\r\n        ");
                // LayoutView applies MainLayout explicitly here, because NotFound content does not
                // pass through RouteView and so gets no default layout.
                notFoundBuilder.OpenComponent<LayoutView>(13);
                notFoundBuilder.AddAttribute(14, "Layout", typeof(MainLayout));
                notFoundBuilder.AddAttribute(15, "ChildContent", new RenderFragment(layoutBuilder =>
                {
                    layoutBuilder.AddMarkupContent(16, "<p role=\"alert\">Sorry, there's nothing at this address.</p>");
                }));
                notFoundBuilder.CloseComponent();
            };

            builder.OpenComponent<Router>(0);
            builder.AddAttribute(1, "AppAssembly", typeof(App).Assembly);
            builder.AddAttribute(2, "Found", found);
            builder.AddAttribute(6, "NotFound", notFound);
            builder.CloseComponent();
        }
    }
}
