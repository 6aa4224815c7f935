namespace belnetor.OfficeLine.Integration.Print
{
    using System;
    using System.IO;
    using System.Net.NetworkInformation;
    using System.Runtime.InteropServices;
    using System.Text;
    using System.Threading.Tasks;

    /// <summary>
    /// Helper class providing methods to check and convert UNC paths if network drives are provided
    /// </summary>
    internal class NetworkDirectoryHelper
    {
        #region Imported methods

        /// <summary>
        /// Maps a local drive name such as "Z:" to the remote name it is connected to. Here the
        /// return code is not evaluated.
        /// </summary>
        [DllImport ("mpr.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int WNetGetConnection (
            [MarshalAs (UnmanagedType.LPTStr)] string localName,
            [MarshalAs (UnmanagedType.LPTStr)] StringBuilder remoteName,
            ref int length);

        [DllImport ("shlwapi.dll")]
        public static extern bool PathIsNetworkPath (string Path);

        #endregion Imported methods

        #region Public methods

        /// <summary>
        /// Converts drive letter path to UNC path ragrding to network check
        /// </summary>
        /// <param name="originalPath">Path to check</param>
        /// <param name="PingSuccess"> if ping not success</param>
        /// <returns>Converted path</returns>
        public static string GetUNCPath (string originalPath, ref bool PingSuccess)
        {


            // 512 characters is the buffer handed to WNetGetConnection. size passes that length in
            // by reference.
            StringBuilder sb = new StringBuilder (512);
            int size = sb.Capacity;

            // look for the {LETTER}: combination ...
            if (originalPath.Length > 2 && originalPath [1] == ':')
            {
                // don't use char.IsLetter here - as that can be misleading
                // the only valid drive letters are a-z && A-Z.
                char c = originalPath [0];
                // Only ASCII drive letters are accepted. Any other path is returned unchanged.
                if ((c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z'))
                {
                    // Only the first two characters, for example "Z:", are passed to the lookup.
                    int error = WNetGetConnection (originalPath.Substring (0, 2), sb, ref size);

                    DirectoryInfo di = new DirectoryInfo (originalPath);
                    // A local or unmapped drive leaves the buffer without a network path, so the
                    // original path is returned and PingSuccess keeps its incoming value.
                    if (PathIsNetworkPath (sb.ToString ()))
                    {
                        // Takes the server name between the leading backslashes and the next one.
                        // For example, "\\srv\daten" gives "srv". This relies on the remote name
                        // having a backslash after the server.
                        if (!IsDriveReady (sb.ToString ().Trim ().Substring (2, (sb.ToString ().Trim ().IndexOf ("\\", 2)) - 2)))
                        {
                            PingSuccess = false;
                           
                        }
                        else
                        {
                            PingSuccess = true;
                        }
                        // Swaps the drive root for the share. For example, "Z:\Export\A" becomes
                        // "Export\A", which is combined to "\\srv\daten\Export\A".
                        var pathRoot = Path.GetPathRoot (originalPath);
                        string networkShare = Path.GetFullPath (originalPath).Substring (pathRoot.Length);
                        return Path.Combine (sb.ToString ().TrimEnd (), networkShare);
                    }
                }
            }

            return originalPath;
        }

        /// <summary>
        /// Pings the server once. Returns true only on IPStatus.Success. Any exception is logged
        /// and yields false.
        /// </summary>
        private static bool IsDriveReady (String serverName)
        {
            bool result = false;
            // The timeout is in milliseconds, so a slow reply counts as not ready.
            int pingTimeout = 5;

            try
            {
                Ping pingSender = new Ping ();
                PingOptions options = new PingOptions ();
                // Use the default Ttl value which is 255 for Wnidows devices which is configured by default

                options.DontFragment = true;

                // Create a buffer of 32 bytes of data to be transmitted.
                string pingServer = serverName;
                // These 32 bytes are the ping payload. Only the length matters here.
                string data = "aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa";
                byte [] buffer = Encoding.ASCII.GetBytes (data);
              

                // Send the ping request and wait for response.
                PingReply pingReply;
                using (pingSender)
                {
                    pingReply = pingSender.Send (pingServer, pingTimeout, buffer, options);
                }

                if (pingReply.Status == IPStatus.Success)
                {
                    result = true;
                }

                return result;
            }
            catch (Exception ex)
            {
                Tools.TraceLog().Error(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Checks if directory path is existing asynchronous
        /// </summary>
        /// <param name="exportPath">Path to check</param>
        /// <returns>Result</returns>
        public static bool CheckExistingPath (string exportPath)
        {
            // Directory.Exists on an unreachable share can block. The check therefore runs on a
            // separate task.
            Func<bool> func = () => Directory.Exists (exportPath);

            Task<bool> t = new Task<bool> (func);
            t.Start ();
            // After 100 ms without an answer the result is false, even if the folder exists. The
            // task keeps running in the background.
            if (t.Wait (100))
            {
                return t.Result;
            }
            else
            {
                return false;
            }
        }

        #endregion Public methods
    }
}
