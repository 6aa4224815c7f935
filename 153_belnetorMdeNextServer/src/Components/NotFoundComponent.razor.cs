using Microsoft.AspNetCore.Components;
using System.Collections.Generic;
using System.Diagnostics;

namespace belnetor.MdeNext.Server.Components
{
    /// <summary>
    /// This component throws as soon as it is initialized; App renders it inside an ErrorBoundary,
    /// so the not-found route still shows its title and message.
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
