using Microsoft.AspNetCore.Components;
using System.Collections.Generic;
using System.Diagnostics;

namespace belnetor.MdeNext.Server.Components
{
    /// <summary>
    /// This component throws as soon as it is initialized, so rendering the not-found route always
    /// ends in a KeyNotFoundException.
    /// </summary>
    public class NotFoundComponent : ComponentBase
    {
        /// <summary>
        /// DebuggerHidden keeps the debugger from breaking inside this method when it throws.
        /// </summary>
        [DebuggerHidden]
        protected override void OnInitialized()
        {
            throw new KeyNotFoundException("Sorry, there's nothing at this address.");
        }
    }
}
