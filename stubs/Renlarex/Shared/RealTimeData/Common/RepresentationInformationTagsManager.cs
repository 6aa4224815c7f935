// Stand-in for the Renlarex host: builds the tags of a container's representation information (Renlarex.Shared.RealTimeData.Common),
// here the cells the client is to focus.
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Shared.SData.Syndication;

namespace Renlarex.Shared.RealTimeData.Common
{
    public class RepresentationInformationTagsManager
    {
        public RepresentationInformationTagsManager(DataContainer container) { }

        public List<SetFocusedCellParam> SetFocusedCellParams { get; } = new List<SetFocusedCellParam>();

        /// <summary>Adds a "SetFocusedCell" tag per cell to the container's representation information.</summary>
        public void Build(DataContainer container)
        {
            var info = container.GetRepresentationInformation() ?? new RepresentationInformation();
            var tags = SetFocusedCellParams.Select(p => "SetFocusedCell:" + p.FocusedFieldname + ":" + p.FocusedUUID + ":" + p.FocusedColumnname);
            info.Tags = string.Join(",", new[] { info.Tags }.Where(t => !string.IsNullOrEmpty(t)).Concat(tags));
            container.SetRepresentationInformation(info);
        }
        // the form of 097: the flags and sorted grids are given first, then BuildTags gives the tag text
        public RepresentationInformationTagsManager() { }

        public bool HasTag_SetDirtyTrue { get; set; }
        public bool HasTag_SetDirtyFalse { get; set; }
        public bool HasTag_ClearOldMessages { get; set; }
        public List<string> SortedGridFieldnames { get; } = new List<string>();

        /// <summary>The tags as one comma-separated text: the flags set, one "SortedGrid" tag per grid and the focused cells.</summary>
        public string BuildTags()
        {
            var tags = new List<string>();
            if (HasTag_SetDirtyTrue) tags.Add("SetDirtyTrue");
            if (HasTag_SetDirtyFalse) tags.Add("SetDirtyFalse");
            if (HasTag_ClearOldMessages) tags.Add("ClearOldMessages");
            tags.AddRange(SortedGridFieldnames.Select(f => "SortedGrid:" + f));
            tags.AddRange(SetFocusedCellParams.Select(p => "SetFocusedCell:" + p.FocusedFieldname + ":" + p.FocusedUUID + ":" + p.FocusedColumnname));
            return string.Join(",", tags);
        }
    }
}
