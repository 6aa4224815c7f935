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
    }
}
