namespace belnetor.Sage100.Wawi.Kundenhierarchie
{
    /// <summary>
    /// Security app-level feature entry constants for Kundenhierarchie feature.
    /// </summary>
    public class Constants
    {
        /// <summary>
        /// App Name
        /// </summary>
        public const string SecurityKundenhierarchieAppName = "Kundenhierarchie";
        /// <summary>
        /// App Package ID
        /// </summary>
        public const short SecurityKundenhierarchieAppId = 55;

        /// <summary>
        /// Revision - update on each release
        /// </summary>
        public const short SecurityKundenhierarchieRevision = 1;

        /// <summary>
        /// Supports Client Platform
        /// </summary>
        public const bool SecurityKundenhierarchieSupportsClient = true;

        /// <summary>
        /// Supports Single-User Light platform.
        /// </summary>
        public const bool SecurityKundenhierarchieSupportsLight = true;
    }
}
