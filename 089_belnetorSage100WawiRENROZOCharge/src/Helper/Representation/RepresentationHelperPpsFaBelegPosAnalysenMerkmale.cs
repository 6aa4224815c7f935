/*
 * Turns three optional flags into client tags and hands the result to the position's data
 * container. The tags are collected in a list, joined into one separated string and passed to a
 * RepresentationInformationBuilder, whose BuildOnlyIfRequired result is set on the container.
 */
using System.Collections.Generic;
using Renlarex.Shared.SData.Syndication;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation
{
    /// <summary>
    /// Representation information of the analysis characteristics of one FaBeleg position: the client tags
    /// (ClearOldMessages, SetDirtyTrue / SetDirtyFalse), as RepresentationHelperChargenAnalysen sends them.
    /// </summary>
    public class RepresentationHelperPpsFaBelegPosAnalysenMerkmale
    {
        public static void SetRepresentationInformation(AnalysenMerkmaleMainFaBelegPositionDataContainer dataContainer, AnalysenMerkmaleMainFaBelegPositionItem item, bool? clearOldMessages, bool? setDirtyTag = null, bool? resetDirtyTag = null)
        {
            if (item == null || dataContainer == null)
                return;
            IList<string> tags = new List<string>();
            if (clearOldMessages == true)
                tags.Add("ClearOldMessages");
            // Setting the dirty state wins over resetting it, so at most one dirty tag is sent;
            // for example clearOldMessages true and both dirty flags true yield ClearOldMessages
            // and SetDirtyTrue.
            if (setDirtyTag == true)
                tags.Add("SetDirtyTrue");
            else if (resetDirtyTag == true)
                tags.Add("SetDirtyFalse");
            var repInfo = new RepresentationInformationBuilder();
            if (tags.Count > 0)
                repInfo.AddTags(tags.CreateSeparetedString());
            dataContainer.SetRepresentationInformation(repInfo.BuildOnlyIfRequired());
        }
    }
}
