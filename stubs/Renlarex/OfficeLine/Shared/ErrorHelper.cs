// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.ErrorHelper: raises an application error as the
// host's exception, the text formatted with its arguments.
using System;
using System.Globalization;

namespace Renlarex.OfficeLine.Shared
{
    public static class ErrorHelper
    {
        public static void RaiseError(ApplicationError number, string description, params object[] args)
        {
            var text = args == null || args.Length == 0 ? description : string.Format(CultureInfo.CurrentCulture, description, args);
            throw new OfficeLineException(text);
        }
    }
}
