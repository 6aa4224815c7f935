// Stand-in for the Renlarex host type Renlarex.Core.Tools.FileNameApi: file-name helpers (characters a Windows file name
// cannot hold are removed).
using System.Linq;

namespace Renlarex.Core.Tools
{
    public static class FileNameApi
    {
        private static readonly char[] Invalid = { '\\', '/', ':', '*', '?', '"', '<', '>', '|' };

        public static string FileNameRemoveChars(string fileName) =>
            fileName == null ? null : new string(fileName.Where(c => c >= ' ' && !Invalid.Contains(c)).ToArray());
    }
}
