/*
 * Declares the builder contract for outside-manufacturing processes: a build engine that can be
 * disposed and exposes the document being processed.
 */
using System;


using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegEngine;

using belnetor.Sage100.Integration.BuildEngine;

namespace belnetor.Sage100.Pps.Fremdfertigung.Builders
{
    public interface IPpsFfBuildEngine
        : IProcessBuildEngine, IDisposable
    {
        Beleg Beleg { get; }
    }
}
