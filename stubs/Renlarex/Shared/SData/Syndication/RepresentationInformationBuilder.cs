// Stand-in for the Renlarex host: the representation information an SData answer carries (hidden, disabled and
// read-only fields) (Renlarex.Shared.SData.Syndication).
using System.Collections.Generic;

namespace Renlarex.Shared.SData.Syndication
{
    public class RepresentationInformationBuilder
    {
        public List<string> HiddenFields { get; } = new List<string>();
        public List<string> DisabledFields { get; } = new List<string>();
        public List<string> ReadOnlyFields { get; } = new List<string>();

        public void AddHiddenFields(params string[] names) => HiddenFields.AddRange(names);
        public void AddDisabledFields(params string[] names) => DisabledFields.AddRange(names);
        public void AddReadOnlyFields(params string[] names) => ReadOnlyFields.AddRange(names);
    }
}
