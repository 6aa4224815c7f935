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
        public List<string> Tags { get; } = new List<string>();
        public void AddTags(params string[] tags) => Tags.AddRange(tags);

        /// <summary>The lists, each joined with commas.</summary>
        public RepresentationInformation Build() => new RepresentationInformation
        {
            HiddenFields = string.Join(",", HiddenFields), DisabledFields = string.Join(",", DisabledFields),
            ReadOnlyFields = string.Join(",", ReadOnlyFields), Tags = string.Join(",", Tags)
        };

        /// <summary>Null when no list holds anything, else <see cref="Build"/>.</summary>
        public RepresentationInformation BuildOnlyIfRequired()
            => HiddenFields.Count + DisabledFields.Count + ReadOnlyFields.Count + Tags.Count == 0 ? null : Build();
    }
}
