// Stand-in for the host's indexed property BelegPosition.UserDefinedProperty(name) of a production order position,
// which VB reads and sets by name (C# callers use set_UserDefinedProperty): a value set on the position, else the
// position's user field of that name as loaded.
using System;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class UserDefinedPropertyAccessor
    {
        private readonly BelegPosition _position;
        internal UserDefinedPropertyAccessor(BelegPosition position) { _position = position; }

        public object this[string name]
        {
            get => _position.UserDefinedPropertiesChanged.TryGetValue(name, out var v) ? v : _position.UserProperties[name]?.Value;
            set => _position.set_UserDefinedProperty(name, value);
        }
    }
}
