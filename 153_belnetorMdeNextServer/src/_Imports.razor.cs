/*
 * Declares a class whose only method, Execute, has an empty body.
 */
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Routing;
using Microsoft.AspNetCore.Components.Web;
using MudBlazor;

namespace belnetor.MdeNext.Server
{
    public class _Imports
    {
        protected void Execute()
        {
        }
    }
}
