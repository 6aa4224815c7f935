/*
 * Attribute that carries a display name, a browsable flag and a CommunicationType, all set once in
 * the constructor and exposed only through read-only properties.
 */
using System;

namespace belnetor.Waage.Core
{
    public sealed class CommProviderArtibute : Attribute
    {
        private string _displayName;
        private bool _browseable;
        private CommunicationType _commType;

        public string DisplayName => _displayName;

        public bool Browsable => _browseable;

        public CommunicationType CommunicationType => _commType;

        /// <summary>
        /// Arguments run browsable, display name, communication type, which is not the order the
        /// properties are declared in.
        /// </summary>
        public CommProviderArtibute(bool browsable, string displayName, CommunicationType commType)
        {
            _browseable = browsable;
            _displayName = displayName;
            _commType = commType;
        }
    }
}
