/*
 * Defines the contract for an engine that processes an MDE document within a client. It is set up
 * through Initialize, offers Prepare, Execute and Print, and exposes the prepared document, the
 * results and the pre-builders. IMdeBuildEnginePps adds a production order manager and an end
 * mode. The warnings interface is separate from both.
 */
using System;
using System.Collections.Generic;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.Mde;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Mde;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    using belnetor.Sage100.Integration.Pps;

    public interface IMdeBuildEngine : IDisposable
    {
        Mandant Mandant { get; }

        Message Message { get; set; }

        ApplicationStateInfo Errors { get; }

        bool Autoverarbeiten { get; set; }

        bool TrotzWarnungSpeichern { get; set; }

        MdeBelegart MdeBelegart { get; }

        MdeBeleg Beleg { get; }

        MdeBeleg VorbereiteterBeleg { get; }

        List<MdeBelegResult> BelegResults { get; }

        List<IPreBuilder> PreBuilders { get; }

        void Initialize(Mandant man, Int16 belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, Boolean autoVerarbeiten);

        void Prepare();

        void Execute();

        void Print();

    }
    
    public interface IMdeBuildEnginePps : IMdeBuildEngine, IDisposable
    {
        FaBelegManager FaBelegManager { get; }
        
        FaBeendenMode FaBeendenModus { get; set; }
    }

    /// <summary>
    /// This does not extend IMdeBuildEngine, so callers must test for it on its own.
    /// </summary>
    public interface IMdeBuildEngineWithWarnings
    {
        List<string> AfterExecuteWarnings { get; }
    }
}
